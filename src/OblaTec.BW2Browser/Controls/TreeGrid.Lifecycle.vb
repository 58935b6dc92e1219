' Builds, restyles, initialises and tears down the tree grid. The constructor creates the drawing
' resources, scrollbars, toolbars and views, and calls SetColors for the skin-dependent fonts and
' brushes. OnDesignStyleChanged reuses SetColors whenever the style changes. The first OnLayout
' loads settings, browse context, menus, toolbars and the default filter while data refresh is
' held back, then invalidates the data once. OnAppear keeps enabled and visible states in step
' with focusability, and OnDispose stops asynchronous table work before releasing every resource
' the other methods created.
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Events
Imports OblaTec.BW2Browser.Forms
Imports OblaTec.BW2Browser.Tools
Imports OblaTec.BW2Browser.Controls.Grid.TGHeaders
Imports OblaTec.BW2Browser.Controls.Grid.Filters
Imports OblaTec.BW2Browser.Controls.Grid.Formatting
Imports BW2Global.BW2Global
Imports System.Xml
Imports Nortavex.Shared.Extensions
Imports Nortavex.Shared.Net
Imports System.Runtime.InteropServices

Namespace Controls

    Partial Public Class TreeGrid
        Inherits OblaTec.BW2Browser.Forms.Control
        Implements OblaTec.BW2Browser.Forms.IScrollable
        Implements OblaTec.BW2Browser.Controls.IFilterable
        Implements OblaTec.BW2Browser.Infos.IUpdatableGridInfo



        '-----------------------------	
        Public Sub New(ByVal Container As ControlContainer)
            MyBase.New(Container)
            MyBase.EditItemGUID = "3881a89a-742f-43ce-bbd2-260d2fff24c6"
            ' Both caption texts are looked up once and cached in fields, so later code reads them
            ' without another lookup.
            m_txtTitleBW2Notification = GetCaptionByKey("BW2Notification")
            m_txtTitleBW2StatementError = GetCaptionByKey("BW2StatementError")
            m_AutoScrolling.Interval = 4
            m_Table = New OblaTec.BW2Browser.Tools.Table
            m_App = Application
            m_Portal = m_App.Portal
            m_Item = Container.BusinessItem
            Me.SetFilterTopListItems("")
            m_LineColor = Skin.ControlSkin.GridLineColor
            ' SetColors runs before m_Formatting is assigned, so its closing null check skips the
            ' formatting notification on this first call.
            SetColors()
            m_Formatting = New OblaTec.BW2Browser.Controls.Grid.Formatting.GridFormats(Me)
            '------------------------------------
            m_MoveRectPen = New Pen(Skin.ControlSkin.GridMoveRectPenColor)
            m_MoveTriangleBrush = New SolidBrush(Skin.ControlSkin.GridMoveTriangleBrushColor)
            m_SortSignBrush = New SolidBrush(Skin.ControlSkin.GridSortSignBrushColor)
            ' The sort-sign font uses a fixed 6-point size and the style's font name. SetColors
            ' does not rebuild it, so a later style change keeps the font created here.
            m_SortSignFont = New Font(m_App.CurrentStyle.FontName, 6, FontStyle.Regular)
            m_SortSignPen = New Pen(m_SortSignBrush)
            ' The alternating-row brush exists only when the skin defines a colour and otherwise
            ' stays Nothing. That is why OnDispose checks it before disposing.
            If Skin.ControlSkin.GridAlternatingRowColor <> Color.Empty Then
                m_AlternatingRowBrush = New SolidBrush(Skin.ControlSkin.GridAlternatingRowColor)
            End If
            m_PicExpand = m_Portal.Images.GetImage("Expand")
            m_PicCollapse = m_Portal.Images.GetImage("Collapse")
            m_PicSum = m_Portal.Images.GetImage("Sum")
            m_PicAverage = m_Portal.Images.GetImage("Average")
            m_PicTrue = m_Portal.Images.GetImage("True")
            m_PicFalse = m_Portal.Images.GetImage("False")
            ' Both scrollbars come from the application's control factory by type name, with the
            ' grid as owner. They start hidden and as a square of the style's scrollbar size.
            m_ScrollV = CType(m_App.Controls.CreateInstance("ScrollBar", Me), ScrollBar)

            m_ScrollV.Visible = False
            m_ScrollV.Size = New Size(m_App.CurrentStyle.Metrics.ScrollBarSize, m_App.CurrentStyle.Metrics.ScrollBarSize)

            m_ScrollV.Min = 0
            m_ScrollV.ValueStep = 8
            m_ScrollV.WheelFactor = 4
            m_ScrollH = CType(m_App.Controls.CreateInstance("ScrollBar", Me), ScrollBar)
            m_ScrollH.Size = New Size(m_App.CurrentStyle.Metrics.ScrollBarSize, m_App.CurrentStyle.Metrics.ScrollBarSize)

            m_ScrollH.IsHorizontal = True
            m_ScrollH.Visible = False
            m_ScrollH.Min = 0
            m_ScrollH.ValueStep = 8
            m_ScrollH.WheelFactor = 4
            '-----------------------------------------
            m_TB_Standard = CType(m_App.Controls.CreateInstance("ToolBar", Me), OblaTec.BW2Browser.Controls.ToolBar)
            m_TB_Standard.IgnoreRefresh = True ' is being refreshed by refreshtoolbar
            m_TB_Standard.BorderStyle = ToolBarBorderStyle.Frame
            ' Width 0 and bar height from the style metrics. Only the height is fixed here.
            m_TB_Standard.Size = New Size(0, m_App.CurrentStyle.Metrics.BarHeight)
            m_TB_Standard.Visible = True
            ' The filter toolbar starts hidden. OnAppear later decides its visibility from
            ' protection, edit mode and FilterToolbarVisible.
            m_TB_FilterBar = CType(m_App.Controls.CreateInstance("FilterToolbar", Me), OblaTec.BW2Browser.Controls.FilterToolbar)
            m_TB_FilterBar.Visible = False
            m_TB_FilterBar.IgnoreRefresh = True ' is being refreshed by refreshtoolbar
            m_TB_FilterBar.BorderStyle = ToolBarBorderStyle.Frame
            m_TB_FilterBar.Size = New Size(0, m_App.CurrentStyle.Metrics.BarHeight)
            m_Views = New OblaTec.BW2Browser.Forms.Views(Me)
            Me.AddDefaultAddedItems()
        End Sub

        ''' <summary>
        ''' Disposes every previously created font and brush that is not Nothing, then recreates
        ''' them from the skin. The method can therefore run on every style change without leaving
        ''' old GDI objects behind.
        ''' </summary>
        Private Sub SetColors()
            If m_CellFont IsNot Nothing Then
                m_CellFont.Dispose()
            End If
            If m_CellFontBrush IsNot Nothing Then
                m_CellFontBrush.Dispose()
            End If
            If m_HeaderFont IsNot Nothing Then
                m_HeaderFont.Dispose()
            End If
            If m_HeaderFontBrush IsNot Nothing Then
                m_HeaderFontBrush.Dispose()
            End If
            If m_DisabledTBBackBrush IsNot Nothing Then
                m_DisabledTBBackBrush.Dispose()
            End If
            If m_BackBrush IsNot Nothing Then
                m_BackBrush.Dispose()
            End If
            If m_ContainerBackBrush IsNot Nothing Then
                m_ContainerBackBrush.Dispose()
            End If
            If m_RowGCBackBrush IsNot Nothing Then
                m_RowGCBackBrush.Dispose()
            End If
            If m_HeaderBackBrush IsNot Nothing Then
                m_HeaderBackBrush.Dispose()
            End If

            If m_CurrentFocusBrush IsNot Nothing Then
                m_CurrentFocusBrush.Dispose()
            End If

            If m_CurrentFocusBrushWithRules IsNot Nothing Then
                m_CurrentFocusBrushWithRules.Dispose()
            End If

            If m_CurrentNoFocusBrush IsNot Nothing Then
                m_CurrentNoFocusBrush.Dispose()
            End If


            m_CellFont = CType(Skin.ControlSkin.GridCellFont.Clone, Font)
            m_CellFontBrush = New SolidBrush(Skin.ControlSkin.GridCellFontBrushColor)
            m_HeaderFont = CType(Skin.ControlSkin.Font.Clone, Font)
            m_HeaderFontBrush = New SolidBrush(Skin.ControlSkin.GridHeaderFontBrushColor)
            ' row height berechnen
            Dim RowHeightAuto As Integer = CInt((m_CellFont.FontFamily.GetLineSpacing(FontStyle.Bold) * m_CellFont.Height) / m_CellFont.FontFamily.GetEmHeight(FontStyle.Bold))
            ' The computed height is line spacing times font height over em height. For example,
            ' 2355 * 15 / 2048 = 17.25, which CInt rounds to 17, plus 2 gives 19. Math.Max means
            ' heights only grow: an existing row height of 22 stays 22 even if the new font is
            ' smaller.
            m_RowHeight = Math.Max(m_RowHeight, RowHeightAuto + 2)
            m_ColumnHeaderHeight = Math.Max(m_ColumnHeaderHeight, RowHeightAuto + 2)
            ' The row node collection receives the new height so that existing rows are measured
            ' with it too.
            m_RowNodes.SetHeight(m_RowHeight)

            ' These four brushes derive from the container's back colour, so they are rebuilt here
            ' together with the skin brushes rather than once in the constructor.
            m_DisabledTBBackBrush = New SolidBrush(Skin.ControlSkin.GetGridDisabledTBBackBrush(Me.Container.Backcolor))
            m_BackBrush = New SolidBrush(Skin.ControlSkin.GridBackBrushColor)
            m_ContainerBackBrush = New SolidBrush(Skin.ControlSkin.GetGridContainerBackBrushColor(Me.Container.Backcolor))
            m_RowGCBackBrush = New SolidBrush(Skin.ControlSkin.GetGridRowGCBackBrushColor(Me.Container.Backcolor))
            m_HeaderBackBrush = New SolidBrush(Skin.ControlSkin.GetGridHeaderBackBrushColor(Me.Container.Backcolor))

            m_CurrentFocusBrush = New SolidBrush(Skin.ControlSkin.GridCurrentFocusBrushColor)
            m_CurrentFocusBrushWithRules = New SolidBrush(Skin.ControlSkin.GridCurrentFocusBrushWithRulesColor)
            m_CurrentNoFocusBrush = New SolidBrush(Skin.ControlSkin.GridCurrentNoFocusBrushColor)

            ' m_Formatting is Nothing during the constructor's call and also after OnDispose, so
            ' the notification is sent only when the formatting object exists.
            If Not m_Formatting Is Nothing Then
                m_Formatting.OnDesignStyleChanged()
            End If
        End Sub

        ''' <summary>
        ''' Rebuilds the grid's own fonts and brushes first, then forwards the change to both
        ''' toolbars and both scrollbars, and finally to the base class.
        ''' </summary>
        Public Overrides Sub OnDesignStyleChanged()
            SetColors()
            If Not m_TB_Standard Is Nothing Then
                m_TB_Standard.OnDesignStyleChanged()
            End If
            If Not m_TB_FilterBar Is Nothing Then
                m_TB_FilterBar.OnDesignStyleChanged()
            End If
            If Not ScrollV Is Nothing Then
                ScrollV.OnDesignStyleChanged()
            End If
            If Not ScrollH Is Nothing Then
                ScrollH.OnDesignStyleChanged()
            End If
            MyBase.OnDesignStyleChanged()
        End Sub

        '----------------------------------------------------------------------------------------------------------------------------------------
        '   Name : OnDispose()
        '   Abstract : Replacement for Class_Terminate Function 
        '       Clean Up / SP Cache / Delete Variables
        '----------------------------------------------------------------------------------------------------------------------------------------
        Protected Overrides Sub OnDispose()
            ' must not check sp_exists since OnDispose is called before connection
            ' is terminated at logout which means that sp-exists() returns false
            '------------------------------
            On Error Resume Next
            ' With On Error Resume Next active, any statement that throws is skipped and teardown
            ' continues with the next one. The async table provider is stopped first, so no
            ' further table data arrives while resources are being released.
            If m_asyncGetTableProvider IsNot Nothing Then
                m_asyncGetTableProvider.Stop()
                m_asyncGetTableProvider = Nothing
            End If
            ' Each pending async consumer is disposed by index before the list is cleared, so none
            ' stays referenced after teardown.
            If Me.m_AsyncTableConsumers.Count > 0 Then
                For e As Integer = 0 To Me.m_AsyncTableConsumers.Count - 1
                    CType(Me.m_AsyncTableConsumers(e), AsyncGetTableConsumer).Dispose()
                Next
                Me.m_AsyncTableConsumers.Clear()
            End If
            m_Item = Nothing
            CloseEditBItem()
            CloseCube()
            m_AutoScrolling.Dispose()
            '-------------- formattier Class schließen --------------
            m_Formatting.Dispose()
            m_Formatting = Nothing
            m_FormatLink.Dispose()
            m_FormatLink = Nothing
            '------------------------ Rules-Class freigeben
            m_Rules.Dispose()
            m_Rules = Nothing
            ' Each GDI object is disposed before its field is set to Nothing, which releases the
            ' handle even while other references exist.
            m_DisabledTBBackBrush.Dispose()
            m_DisabledTBBackBrush = Nothing
            m_BackBrush.Dispose()
            m_BackBrush = Nothing
            m_RowGCBackBrush.Dispose()
            m_RowGCBackBrush = Nothing
            m_HeaderBackBrush.Dispose()
            m_HeaderBackBrush = Nothing
            m_HeaderFont.Dispose()
            m_HeaderFont = Nothing
            m_HeaderFontBrush.Dispose()
            m_HeaderFontBrush = Nothing
            '----------------------------------------
            m_MoveRectPen.Dispose()
            m_MoveRectPen = Nothing
            m_MoveTriangleBrush.Dispose()
            m_MoveTriangleBrush = Nothing
            m_SortSignBrush.Dispose()
            m_SortSignBrush = Nothing
            m_SortSignPen.Dispose()
            m_SortSignPen = Nothing
            m_SortSignFont.Dispose()
            m_SortSignFont = Nothing
            ' This is the only brush that is checked first, because the constructor creates it
            ' only when the skin defines an alternating colour.
            If m_AlternatingRowBrush IsNot Nothing Then
                m_AlternatingRowBrush.Dispose()
                m_AlternatingRowBrush = Nothing
            End If

            '----------------------------------------
            m_PicExpand = Nothing
            m_PicCollapse = Nothing
            m_PicSum = Nothing
            m_PicAverage = Nothing
            m_PicTrue = Nothing
            m_PicFalse = Nothing
            '----------------------------------------
            m_CellFont.Dispose()
            m_CellFont = Nothing
            m_CellFontBrush.Dispose()
            m_CellFontBrush = Nothing
            m_CurrentFocusBrush.Dispose()
            m_CurrentFocusBrush = Nothing
            m_CurrentFocusBrushWithRules.Dispose()
            m_CurrentFocusBrushWithRules = Nothing
            m_CurrentNoFocusBrush.Dispose()
            m_CurrentNoFocusBrush = Nothing
            m_ContainerBackBrush.Dispose()
            m_ContainerBackBrush = Nothing
            ' Picture disposal is delegated to DisposePictures before the translated picture
            ' reference is cleared.
            DisposePictures()
            m_TranslatedPics = Nothing
            '-----------------------------------------
            m_FilterControls.Clear()
            m_FilterControls = Nothing
            '---- freigeben
            m_App = Nothing
            m_Portal = Nothing
            m_Table = Nothing
            dataProvider = Nothing
            ' Column and row node collections are emptied before their fields are dropped.
            m_ColNodes.Clear()
            m_ColNodes = Nothing
            m_RowNodes.Clear()
            m_RowNodes = Nothing
            If Not m_Views Is Nothing Then
                m_Views.Dispose()
                m_Views = Nothing
            End If
            ' Chart and external controls are released last among the grid's own parts, and the
            ' base OnDispose runs only after all of them.
            ChartDispose()
            DisposeExternalControls()
            MyBase.OnDispose()
        End Sub
        '-----------------------------	

        Protected Overrides Sub OnAppear(ByVal FirstTime As Boolean)
            MyBase.OnAppear(FirstTime)
            ' Edit mode counts as able to receive focus, so a container being edited keeps the
            ' toolbars and scrollbars enabled.
            Dim CanReceiveFocus_ As Boolean = Me.CanReceiveFocus OrElse Me.Container.InEditmode
            ' The enable and visibility updates run only when the combined focus state differs
            ' from the one stored at the last appearance. Repeated appearances with the same state
            ' skip them.
            If m_LastCanReceiveFocus <> CanReceiveFocus_ Then
                m_LastCanReceiveFocus = CanReceiveFocus_
                m_TB_Standard.Enabled = CanReceiveFocus_
                m_ScrollV.Enabled = CanReceiveFocus_
                m_ScrollH.Enabled = CanReceiveFocus_
                ' Toolbars and filter controls may show only when Protection converts to True or
                ' the container is in edit mode. Their own visibility flags must also be set.
                Dim CanSeeToolbars As Boolean = (CBool(Me.Protection) OrElse Container.InEditmode)
                For Each FilterItem As OblaTec.BW2Browser.Controls.Grid.Filters.FilterControl In m_FilterControls
                    FilterItem.Control.Enabled = CanReceiveFocus_
                    FilterItem.Control.Visible = CanSeeToolbars AndAlso m_FilterControlsVisible
                Next
                m_TB_Standard.Visible = CanSeeToolbars AndAlso m_TB_Standard_Visible
                m_TB_FilterBar.Visible = CanSeeToolbars AndAlso Me.FilterToolbarVisible
            End If
            ' The resize runs on every appearance, even when the focus state has not changed, so
            ' the layout is recomputed for the current position and size.
            OnResize(Position, Size)
        End Sub

        Protected Overrides Sub OnLayout()
            Try

                ' The whole initialisation runs only once. m_LayoutInitialised is set in the
                ' Finally block, so a failure part-way does not cause a retry on every later
                ' layout pass.
                If Not m_LayoutInitialised Then
                    Try
                        Try
                            ' Loading settings and filters can trigger data refreshes. This flag
                            ' suppresses them until the Finally block clears it, after which
                            ' InvalidateData requests a single refresh.
                            m_IgnoreRefreshData = True ' no refresh neccessary until here

                            Try
                                ' If loading the user's saved settings throws, RestoreLayout is
                                ' used instead, and initialisation continues.
                                LoadUserSettings()
                            Catch ex As Exception
                                RestoreLayout()
                            End Try
                            InitBrowseLayout()
                            ConfigureMenuItems()
                            ConfigureToolbars()
                            Try
                                ' The default filter applies only when the filter bar has no saved
                                ' user settings and a default filter GUID is set. Any error here
                                ' is traced and does not stop the remaining setup.
                                If Not m_TB_FilterBar.HasUserSettings AndAlso m_DefaultFilterGUID <> "" Then
                                    Dim FilterSQL As OblaTec.BW2Browser.BusinessObjects.SimpleSQLFilter = Me.m_TB_FilterBar.GetFilterByID(Me.m_Portal.GetItemIDbyGUID(m_DefaultFilterGUID))
                                    Me.m_TB_FilterBar.AddCompactModeFilterToSelection(FilterSQL, Nothing)
                                End If
                            Catch eError As Exception
                                TraceError(eError)
                            End Try
                            ' The selection-changed handler is called directly, so the filter
                            ' selection built above is processed even though no event was raised.
                            m_TB_FilterBar_SelectedFilterChanged(m_TB_FilterBar)
                        Catch e As Exception
                            TraceError(e)
                        End Try
                    Finally
                        m_LayoutInitialised = True
                        m_IgnoreRefreshData = False
                    End Try
                    InvalidateData()

                    MakeToolbarsVisible()
                End If
            Catch e As Exception
                TraceError(e)
            End Try
        End Sub

        Protected Overrides Sub OnNameChange(ByVal NewName As String)
            MyBase.OnNameChange(NewName)
        End Sub

        Protected Overrides Sub OnCheckReadOnly()
            ' The toolbar is refreshed before the display is invalidated, so the repaint shows the
            ' updated toolbar state.
            RefreshToolbar()
            InvalidateDisplay()
        End Sub

        Private Sub InitBrowseLayout()
            Dim oBrowseContext As OblaTec.BW2Browser.BusinessObjects.BrowseContext = Me.BrowseContext
            If Not oBrowseContext Is Nothing AndAlso Not Me.Name.StartsWith("_") Then    'tab dont use this settings 
                SearchText = oBrowseContext.SearchText
                ' The restriction is stored under a fixed key, so applying the context again
                ' replaces the earlier restriction instead of adding a second one.
                If oBrowseContext.RestrictionSQL <> "" Then
                    SQLAdditionalRestrictions.Item("BrowseContextRestriction") = oBrowseContext.RestrictionSQL
                End If

                ' Suppressing saved filters clears the current selection and also stops the filter
                ' toolbar from saving that empty selection as a user setting.
                If oBrowseContext.SuppressSavedFilters Then
                    Me.FilterToolbar.ClearSelection()
                    Me.FilterToolbar.SuppressSaveFilterUserSetting = True
                End If

                ' Recommended filters make the filter toolbar visible and are added one by one to
                ' the selection, unless the context suppresses them.
                If oBrowseContext.HasRecommendedFilter AndAlso Not oBrowseContext.SuppressRecommendedFilters Then
                    FilterToolbarVisible = True
                    For Each oRecommendedFilter As OblaTec.BW2Browser.BusinessObjects.SimpleSQLFilter In oBrowseContext.RecommendedFilter
                        Me.FilterToolbar.AddFilterToSelection(oRecommendedFilter)
                    Next
                End If
            End If
        End Sub
        ''' <summary>
        ''' A fixed preferred size of 250 by 200 is returned, independent of content, style or font.
        ''' </summary>
        Public Overrides Function GetPreferredSize() As Size
            Return New Size(250, 200)
        End Function
    End Class
End Namespace
