' Menu and toolbar item state, toolbar and search-box event handling, and header tooltips and
' resize cursors for the grid. IsMenuItemEnabled first works out a default from rows, permissions,
' read-only state and grid style, and then mostly lets QueryMenuItemControlEvent give the final
' answer. The tooltip paths all end in the ShowTooltip overloads. These decide whether text needs
' showing and then raise QueryTooltipText on the container, so a handler can change the text or
' the display flag, or ask for a thumbnail. m_TooltipColumn, m_TooltipRow and
' m_TooltipOLAPColUpperPart record the current tooltip target, so moving inside the same header
' does not re-query it.
#Region "Imports"

Imports System.Drawing
Imports System.Windows.Forms
#End Region

#Region "TreeGrid"
Namespace Controls
Partial Public Class TreeGrid
		Inherits OblaTec.BW2Browser.Forms.Control
		Implements OblaTec.BW2Browser.Forms.IScrollable,
              IFilterable,
              OblaTec.BW2Browser.Infos.IUpdatableGridInfo

#Region "Members"
		'Private Members

#Region "Tooltip"
#End Region

#Region "Headers"
#End Region

#Region "Resize"
#End Region

#Region "Menus"
#End Region

#Region "Asynchron"
#End Region

#End Region


#Region "Event Handlers"

		''' <summary>
		''' Result starts as False, so an exception anywhere in the checks leaves the item disabled.
		''' </summary>
		Private Function IsMenuItemEnabled(ByVal Key As String) As Boolean
			Dim Result As Boolean

			Try
				Dim HasRows As Boolean = m_Table.RowCount > 0
				' With no default business object info and no ID column name, Open is enabled even
				' without rows. HasSQLSelect then requires m_SQL to be empty: if m_SQL is "x", New
				' is disabled.
				Dim HasFKeycolumn As Boolean = Me.DefaultBusinessObjectInfo Is Nothing AndAlso Me.m_BOIDColumn = ""
				Dim buttonOpenEnabled As Boolean = If(HasFKeycolumn, True, HasRows)

				Dim HasSQLSelect As Boolean = If(HasFKeycolumn, Me.m_SQL = "", True)

				' While the external control is visible, every key except SearchText is disabled
				' before any handler is asked.
				If Not Key = "SearchText" AndAlso Me.IsExternalControlVisible() Then Return False

				Select Case Key
					Case "NewItem"
						' The item must have been added to the toolbar or context menu. If the
						' default business object GUID is configured, the Create permission
						' replaces that test completely, even when the item was not added.
						Dim new_Button_Test As Boolean = m_TB_AddedItems.Contains("new") OrElse m_ContextMenu_AddedItems.Contains("new")
						If m_Portal.ConfigurationInfo.BusinessObjectInfos.Exists(Me.DefaultBusinessObjectGUID) Then
							new_Button_Test = Me.HasPermissionStatic(Nortavex.ObjectModel.ItemPermission.Create)
						ElseIf Me.m_IsEmptyDropDownNewItem Then
							new_Button_Test = False
						End If
						Dim ok As Boolean = HasSQLSelect AndAlso new_Button_Test AndAlso (Not [ReadOnly]) AndAlso Not Me.ROByParent()
						Result = Me.QueryMenuItemControlEvent(Key, ok, False, False)
					Case "OpenItem"
						Dim Open_Button_Test As Boolean = (m_TB_AddedItems.Contains("open") OrElse m_ContextMenu_AddedItems.Contains("open")) AndAlso Me.HasPermissionStatic(Nortavex.ObjectModel.ItemPermission.Read)
						' Equivalent to buttonOpenEnabled AndAlso Open_Button_Test.
						Dim ok As Boolean = If(Not buttonOpenEnabled, False, Open_Button_Test)
						' The handler is only consulted when rows exist and the open item is
						' present; otherwise the computed value is returned as is.
						If HasRows Then
							If Open_Button_Test Then
								Result = Me.QueryMenuItemControlEvent(Key, ok, False, False)
							Else
								Result = ok
							End If
						Else
							Result = ok
						End If
					Case "DeleteItem", "Remove"
						Dim Remove_Button_Test As Boolean = (m_TB_AddedItems.Contains("remove") OrElse m_ContextMenu_AddedItems.Contains("remove")) AndAlso Me.HasPermissionStatic(Nortavex.ObjectModel.ItemPermission.Delete)
						' Unlike New, Delete also passes when only buttonOpenEnabled is true, but
						' it still needs the remove item, the Delete permission and a writable
						' grid.
						Dim ok As Boolean = (HasSQLSelect OrElse buttonOpenEnabled) AndAlso (Remove_Button_Test AndAlso (Not [ReadOnly])) AndAlso Not Me.ROByParent()
						If HasRows Then
							If Remove_Button_Test Then
								' Both "DeleteItem" and "Remove" are queried under "DeleteItem",
								' so handlers only need to react to one key.
								Result = Me.QueryMenuItemControlEvent("DeleteItem", ok, False, False)
							Else
								Result = ok
							End If
						Else
							Result = ok
						End If
					Case "GotoFirst", "GotoLast"
						' In OLAP style navigation is always off and no handler is asked.
						Dim ok As Boolean = If(m_Style = StyleTypes.OLAP, False, buttonOpenEnabled)
						If Not m_Style = StyleTypes.OLAP Then
							If HasRows Then
								Result = Me.QueryMenuItemControlEvent(Key, ok, False, False)
							Else
								Result = ok
							End If
						Else
							Result = ok
						End If
					Case Else
						Select Case m_Style
							Case StyleTypes.Normal
								Select Case Key
									Case "SearchText"
										' The default is enabled unless more data can still arrive
										' and a local filter is in use; with
										' IsAbleToReceiveMoreData True and UseLocalFilter True,
										' the default passed is False.
										Result = Me.QueryMenuItemControlEvent(Key, If(Me.IsAbleToReceiveMoreData, If(UseLocalFilter, False, True), True), False, False)

										' Returning here skips the generic query at the end of
										' Case Else.
										Return Result
									Case "SeriesMutation"
										' SeriesMutation is always disabled in Normal style,
										' without raising an event.
										Result = False
										Return Result
								End Select
							Case StyleTypes.Hierarchical
								Select Case Key
									Case "Indent", "Outdent"
										' Indent and Outdent are refused while filtered or
										' read-only, whether read-only is set on the grid or comes
										' from the parent, since the visible tree would not match
										' the stored one.
										If Me.IsFiltered OrElse Me.ReadOnly OrElse Me.ROByParent() Then
											Result = False
										Else
											' The last two arguments tell the handler whether the
											' key is Indent or Outdent.
											Result = Me.QueryMenuItemControlEvent(Key, False, Key = "Indent", Key = "Outdent")
										End If
										Return Result

									Case "SaveTree"
										If Me.IsFiltered Then
											Result = False
										Else
											Result = Me.QueryMenuItemControlEvent(Key, False, False, False)
										End If
										Return Result
								End Select
						End Select
						' Any other key, or a key the style cases did not return for, gets False
						' as its default and the handler decides.
						Result = Me.QueryMenuItemControlEvent(Key, False, False, False)
				End Select
			Catch ex As Exception
				TraceError(ex)
			End Try

			Return Result
		End Function

		''' <summary>
		''' A right click on the toolbar outside any item (sender is Nothing) opens a two-item popup
		''' built from the root menu, but only when user settings are saved. StopEdit ends cell
		''' editing before the popup takes input.
		''' </summary>
		Private Sub m_TB_Standard_Click(ByVal sender As Tools.MenuItem, ByVal Button As MouseButtons) Handles m_TB_Standard.Click
			If sender Is Nothing Then
				If Button = MouseButtons.Right Then
					If m_SaveUserSettings Then
						Dim RootMenuBar As Tools.MenuItem = Me.MenuItem
						Dim NewMenuBar As New Tools.MenuBar
						NewMenuBar.Add(RootMenuBar("ShowEditUserSettings"))
						NewMenuBar.Add(RootMenuBar("RestoreLayout"))
						Me.StopEdit(True)
						NewMenuBar.ShowPopUp()
					End If
				End If
			End If
		End Sub

		Private Sub m_TB_Standard_Resize(ByVal sender As Forms.Control, ByRef Position As Point, ByRef Size As System.Drawing.Size) Handles m_TB_Standard.Resize
			' Layout is skipped until the grid and the toolbar are both visible and attached to a
			' container.
			If MyBase.NotYetVisible OrElse Not (Me.Visible AndAlso Not MyBase.Container Is Nothing AndAlso m_TB_Standard.Visible) Then Return
			' The grid is laid out again only when the toolbar size differs from the stored
			' rectangle, which avoids repeated resizes.
			If Not m_TB_Standard_Rect.Size.Equals(Size) Then
				Me.OnResize(Me.Position, Me.Size)
				'Contrôle lui n'as pas changé de position ou de taille, mais l'ensemble de sa vue doit être redessiné
				Me.Refresh()
			End If
		End Sub

		Private Sub m_TB_FilterBar_Resize(ByVal sender As Forms.Control, ByRef Position As Point, ByRef Size As System.Drawing.Size) Handles m_TB_FilterBar.Resize
			If MyBase.NotYetVisible OrElse Not (Me.Visible AndAlso Not MyBase.Container Is Nothing AndAlso m_TB_FilterBar.Visible) Then Return
			If Not m_TB_FilterBar_Rect.Size.Equals(Size) Then
				Me.OnResize(Me.Position, Me.Size)
				Me.InvalidateDisplay()
			End If
		End Sub
		''' <summary>
		''' The filter toolbar's SQL is kept under the single key "FilterToolbar", so a new
		''' selection replaces the old one. Clearing the selection removes it, and InvalidateData
		''' then reloads the rows.
		''' </summary>
		Private Sub m_TB_FilterBar_SelectedFilterChanged(tb As FilterToolbar) Handles m_TB_FilterBar.SelectedFilterChanged
			If tb.SelectedFilters.Count = 0 Then
				Me.SQLAdditionalRestrictions.Remove("FilterToolbar")
			Else
				Me.SQLAdditionalRestrictions("FilterToolbar") = tb.SelectedFiltersSQL()
			End If
			Me.InvalidateData()
		End Sub
		Private Sub m_TB_FilterBar_VisibilityChanged(tb As FilterToolbar, Visible As Boolean) Handles m_TB_FilterBar.VisibilityChanged
			Me.FilterToolbarVisible = Visible
		End Sub
		Private Sub m_InputSearchText_OnMenuItemAutoComplete(sender As Tools.MenuItem, ev As Forms.ControlEventArg) Handles m_InputSearchText.OnMenuItemAutoComplete
			' Autocomplete text changes never open the drop-down list of the search input.
			Dim ev1 As Tools.InputMenuItem.TextChanged = TryCast(ev, Tools.InputMenuItem.TextChanged)
			If Not ev1 Is Nothing Then
				ev1.ShowDropDown = False
			End If
		End Sub


		''' <summary>
		''' The provider is created and started on first use only, with ExtraWaitTime 50; later
		''' calls return the same running instance.
		''' </summary>
		Public Function AsyncGetTableProvider() As AsyncGetTableProvider

			If m_asyncGetTableProvider Is Nothing Then
				m_asyncGetTableProvider = New AsyncGetTableProvider(m_Portal)
				m_asyncGetTableProvider.ExtraWaitTime = 50
				m_asyncGetTableProvider.Start()
			End If

			Return m_asyncGetTableProvider

		End Function

		Private Sub m_InputSearchText_OnRemove(sender As Tools.MenuItem) Handles m_InputSearchText.OnRemove
			' The reference is dropped so later code sees the search input as gone.
			m_InputSearchText = Nothing
		End Sub
		Private Sub m_InputSearchText_PropertyChanged(sender As Tools.MenuItem, PropertyName As String) Handles m_InputSearchText.PropertyChanged
			' The previous flag value is restored in Finally, so nested or failing calls leave it
			' as it was while focus moves back to the grid.
			Dim OldIgnore As Boolean = m_IgnoreSetLocalSearchFocus
			Try
				m_IgnoreSetLocalSearchFocus = True
				' The property name carries the key that moved focus out of the search box; the
				' grid takes focus and then replays the matching navigation.
				If PropertyName = "LostFocusByKey:Up" Then
					'Nécessaire à cause du scroll avec m_InputSearchText.HasFocus axes
					Me.SetFocus()
					Me.ToPreviousRow(False, False, False)
				ElseIf PropertyName = "LostFocusByKey:Down" Then
					'Nécessaire à cause du scroll avec m_InputSearchText.HasFocus axes
					Me.SetFocus()
					Me.ToNextRow(False, False, False)
				ElseIf PropertyName = "LostFocusByKey:Escape" Then
					Me.SetFocus()

				ElseIf PropertyName = "LostFocusByKey:Tab" Then
					Me.SetFocus()
				ElseIf PropertyName = "LostFocusByKey:F3" Then
					Me.SetFocus()
				ElseIf PropertyName = "LostFocusByKey:Home" Then
					Me.SetFocus()
					' Home and End are replayed as key-up events on the grid, with True as the
					' second argument.
					Me.OnKeyUp(Keys.Home, True, False, False)
				ElseIf PropertyName = "LostFocusByKey:End" Then
					Me.SetFocus()
					Me.OnKeyUp(Keys.End, True, False, False)
				ElseIf PropertyName = "LostFocusByKey:PageUp" Then
					Me.SetFocus()
					Me.PageUp()
				ElseIf PropertyName = "LostFocusByKey:PageDown" Then
					Me.SetFocus()
					Me.PageDown()
				End If
			Finally
				m_IgnoreSetLocalSearchFocus = OldIgnore
			End Try
		End Sub
#End Region

#Region "Tooltip"
		Private Function IsTooltipShown(ByVal Column As Grid.TGHeaders.TGHeader, ByVal Row As Grid.TGHeaders.TGHeader, Optional ByVal ForColumnPart As Grid.TGHeaders.TGHeader.Part = Grid.TGHeaders.TGHeader.Part.Normal) As Boolean
			' Column and row are compared by reference, and the part must match as well.
			If Not m_TooltipColumn Is Column OrElse Not m_TooltipRow Is Row Then Return False
			Return m_TooltipPart = ForColumnPart
		End Function

		Private Function HasReturn(ByVal Text As String) As Boolean
			' True if the text contains any carriage return or line feed.
			If InStr(Text, vbCrLf) > 0 Then
				Return True
			ElseIf InStr(Text, Chr(13)) > 0 Then
				Return True
			ElseIf InStr(Text, Chr(10)) > 0 Then
				Return True
			Else
				Return False
			End If
		End Function

		''' <summary>
		''' Uses an item ID instead of measured text. Display only starts from ForceDisplay, and a
		''' handler's text or flag is taken only when the event is handled.
		''' </summary>
		Private Sub ShowTooltip(ByVal DefaultText As String, ByVal ItemID As Long, ByVal TextWidth As Integer, ByVal MaxWidth As Integer, ByVal Column As Grid.TGHeaders.TGHeader, ByVal Row As Grid.TGHeaders.TGHeader, Optional ByVal IgnoreColumnPicture As Boolean = False, Optional ByVal ForceDisplay As Boolean = False)

			Dim Display As Boolean = ForceDisplay
			Dim Text As String

			Dim e As New QueryTooltipText
			' The ID is passed as the event text, so a handler can use it to look up its own text.
			e.Text = ItemID
			e.Displaying = Display
			e.ColumnName = Column.FieldName
			If Row Is Nothing Then
				' RowIndex -1 marks a header tooltip, which has no data row.
				e.RowIndex = -1
			Else
				e.RowIndex = Row.m_Node.DataLink
			End If
			MyBase.Container.RaiseControlEvent(Me, e)
			If e.Handled Then
				Display = e.Displaying
				Text = e.Text
			End If
			If Display Then
				If Not String.IsNullOrEmpty(Text) Then
					MyBase.Container.ToolTipTextActivate(Text)
				Else
					' With no text from the handler, the ID tooltip is anchored to the cell
					' rectangle, shifted by the grid position into container coordinates.
					Dim R As New Rectangle(Column.m_Rect.Left + Me.Position.X, Row.m_Rect.Top + Me.Position.Y, Column.m_Rect.Width, Row.m_Rect.Height)
					MyBase.Container.ToolTipTextActivate(ItemID, DefaultText, R, Nothing)
				End If
			Else
				MyBase.Container.ToolTipTextDeActivate()
			End If
		End Sub

		Private Sub ShowTooltip(ByVal Text As String, ByVal TextWidth As Integer, ByVal MaxWidth As Integer, ByVal Column As Grid.TGHeaders.TGHeader, ByVal Row As Grid.TGHeaders.TGHeader, Optional ByVal IgnoreColumnPicture As Boolean = False, Optional ByVal ForceDisplay As Boolean = False)

			' Text is shown when forced, when it has line breaks, or when it is wider than its
			' space.
			Dim Display As Boolean = ForceDisplay
			If Not Display Then
				If HasReturn(Text) Then
					Display = True
				Else
					' For example, TextWidth 120 and MaxWidth 100 in a column without a picture
					' shows the tooltip.
					Display = (IgnoreColumnPicture OrElse Column.m_PictureKey = "") AndAlso TextWidth > MaxWidth
					If Not Display Then
						Dim Offset As Integer = 0
						If Row Is Nothing Then
							' When the column or cell is partly hidden, Offset reduces the usable
							' width: with MaxWidth 100 and Offset 30, text 80 wide is shown
							' because 80 > 70.
							Display = Not Me.IsColumnVisible(Column, Offset)
						Else
							Display = Not Me.IsCellVisible(Row, Column, Offset, 0)
						End If
						If Display Then
							Display = TextWidth > MaxWidth - Offset
						End If
					End If
				End If
			End If

			Dim e As New QueryTooltipText
			e.Text = Text
			e.Displaying = Display
			e.ColumnName = Column.FieldName
			If Row Is Nothing Then
				e.RowIndex = -1
			Else
				e.RowIndex = Row.m_Node.DataLink
			End If
			MyBase.Container.RaiseControlEvent(Me, e)
			If e.Handled Then
				Display = e.Displaying
				Text = e.Text
				' A thumbnail request is only honoured for data cells; the value in the row's ID
				' column is passed along with the text and cell rectangle.
				If e.Thumbnail AndAlso Not Row Is Nothing Then
					Dim R As New Rectangle(Column.m_Rect.Left + Me.Position.X, Row.m_Rect.Top + Me.Position.Y, Column.m_Rect.Width, Row.m_Rect.Height)
					MyBase.Container.ToolTipTextActivate(Me.m_Table.GetValue(Row.m_Node.DataLink, IDColumn), Text, R, Nothing)
					Return
				End If
			End If
			If Display Then
				MyBase.Container.ToolTipTextActivate(Text)
			Else
				MyBase.Container.ToolTipTextDeActivate()
			End If
		End Sub

		Private Sub ShowTooltip(ByVal Column As Grid.TGHeaders.TGHeader, ByVal Row As Grid.TGHeaders.TGHeader, ByVal RawText As Object, ByVal MaxWidth As Integer, Optional ByVal IgnoreColumnPicture As Boolean = False, Optional ByVal UseValueFormat As Boolean = False)

			Dim Text As String = ""
			If UseValueFormat Then
				' With a value format the raw value is formatted as the column would display it;
				' otherwise a failed string conversion leaves Text empty.
				Text = Me.GetFormattedText(RawText, Column.ValueFormat(False), -1, False)
			Else
				Try
					Text = CType(RawText, String)
				Catch
				End Try
			End If

			' Multi-line text is always shown, so width measuring is skipped and zero widths are
			' passed.
			If HasReturn(Text) Then
				Me.ShowTooltip(Text, 0, 0, Column, Row, IgnoreColumnPicture, True)
			Else
				Me.ShowTooltip(Text, Me.GetTextWidth(Column, Nothing, Text), MaxWidth, Column, Row, IgnoreColumnPicture)
			End If
		End Sub

		Private Function GetInfoTooltipID(ByVal Column As Grid.TGHeaders.TGHeader, ByVal Row As Grid.TGHeaders.TGHeader) As Long
			' An ID is only read for picture columns or columns whose translate format is "short"
			' (case-insensitive). Text that does not parse as a Long gives 0, meaning no item.
			If Column.m_PictureBehaviour <> 0 OrElse String.Equals(Column.m_TranslateFormat, "short", StringComparison.InvariantCultureIgnoreCase) Then
				Dim TextID As String = GetText(Column, Row, True, "", True)
				Dim ItemID As Long = 0
				If Long.TryParse(TextID, ItemID) Then
					Return ItemID
				End If
			End If
			Return 0
		End Function

		Private Sub ShowInfoTooltip(ByVal Text As String, ByVal Column As Grid.TGHeaders.TGHeader, ByVal Row As Grid.TGHeaders.TGHeader)
			Me.ShowTooltip(Text, 0, 0, Column, Row, True, True)
		End Sub

		''' <summary>
		''' The medium text comes from the portal cache. Display is forced even when no ID was found
		''' and the text is empty.
		''' </summary>
		Private Sub ShowPictureTooltip(ByVal Column As Grid.TGHeaders.TGHeader, ByVal Row As Grid.TGHeaders.TGHeader)
			Dim Text As String = ""
			If Not Column.m_TranslatedName = "" Then
				Dim ItemID As Long = Me.GetInfoTooltipID(Column, Row)
				If Not ItemID = 0 Then
					Text = m_Portal.Cache.GetItemTextMedium(ItemID)
				End If
			End If
			Me.ShowInfoTooltip(Text, Column, Row)
		End Sub

		Private Sub ShowDateTooltip(ByVal Column As Grid.TGHeaders.TGHeader, ByVal Row As Grid.TGHeaders.TGHeader)
			' Dates get a tooltip only when the cell has text.
			Dim Text As String = Me.GetText(Column, Row, False, "", True)
			If Not Text = "" Then
				Me.ShowInfoTooltip(Text, Column, Row)
			End If
		End Sub

		Private Sub SetTooltip(ByVal Header As Grid.TGHeaders.TGHeader, Optional ByVal CaptionWithAggregation As Boolean = False)

			If Header Is Nothing Then Exit Sub

			' ShowSortText is the width taken from the caption by sort marks (28 more with child
			' nodes, 2 for right alignment). For example, a 150-wide header with a 16-wide sort
			' region and children leaves 150-16-28 = 106.
			Dim ShowSortText As Integer = 0
			If Header.m_Headers Is m_RowGCHeaders OrElse Header.m_Headers Is m_ColGCHeaders OrElse Header.m_SortIndex > 0 OrElse Header.m_SortFromOrderBy Then
				ShowSortText = Me.GetSortRegionWidth(Header, True, True)
			End If

			If Header.m_Node.ChildCount > 0 Then ShowSortText += 28
			If Header.m_Alignment = TextAlignment.Right Then ShowSortText += 2

			Dim tooltipTxt As String = Header.Caption

			If CaptionWithAggregation Then
				Dim aggregate As String = GetCaptionByKey("GridOLAPAggregationSUM")
				' The caption reads as COUNT(...) when the first measure is a count measure,
				' otherwise as SUM(...).
				If Me.m_MeasuresHeaders.Count > 0 AndAlso IsCountMeasure(Me.m_MeasuresHeaders.Item(0)) Then aggregate = GetCaptionByKey("GridOLAPAggregationCOUNT")
				tooltipTxt = aggregate & "(" & Header.Caption & ")"
			End If


			If Not Me.IsTooltipShown(Header, Nothing) Then
				Me.ShowTooltip(Header, Nothing, tooltipTxt, Header.m_Rect.Width - ShowSortText)
			End If

			' The row is cleared because a header tooltip has no data row.
			m_TooltipColumn = Header : m_TooltipRow = Nothing

		End Sub


		''' <summary>
		''' A header is resizable within m_SizeRegion on either side of its right edge; with Right
		''' 200 and m_SizeRegion 3, X from 197 to 203 qualifies. Outside the zone only m_SizeEnabled
		''' is reset, and the other size fields keep their last values.
		''' </summary>
		Private Sub SetCursor(ByVal Header As Grid.TGHeaders.TGHeader, ByVal X As Integer)

			Dim WithResizeZone As Boolean = False

			If Header Is Nothing Then
				' Without a header, only the OLAP tree column edge can be resized, and that sizes
				' the OLAP row area.
				If m_Style = StyleTypes.OLAP Then
					If X >= m_TreeColRect.Right - m_SizeRegion AndAlso X <= m_TreeColRect.Right + m_SizeRegion Then
						WithResizeZone = True
						m_SizeHeader = Nothing : m_SizeOLAPRows = True : m_SizeOLAPColumns = False
					End If
				End If
			Else
				If X >= Header.m_Rect.Right - m_SizeRegion AndAlso X <= Header.m_Rect.Right + m_SizeRegion Then
					WithResizeZone = True
					m_SizeHeader = Header : m_SizeOLAPRows = False : m_SizeOLAPColumns = m_Style = StyleTypes.OLAP
				End If
			End If

			m_SizeEnabled = WithResizeZone
			If m_SizeEnabled Then
				Cursor = Cursors.VSplit
			Else
				Cursor = Cursors.Default
			End If
		End Sub

		''' <summary>
		''' OLAP column headers with children have two hit areas: an upper one that spans the
		''' children's width and shows the column's own caption, and a lower one under the header
		''' that shows the caption of the column-group header at the node's level.
		''' m_TooltipOLAPColUpperPart records which area was last shown, and the first hit ends the
		''' scan.
		''' </summary>
		Private Sub SetCursorAndTooltipOLAPColumn(ByVal X As Integer, ByVal Y As Integer)

			If m_Style <> StyleTypes.OLAP Then Return

			For Index As Integer = 0 To m_VisibleColumnsHeaders.Count - 1
				Dim Column As Grid.TGHeaders.TGHeader = m_VisibleColumnsHeaders.Item(Index)

				Dim ShowSortTextSize As Integer = 0
				If Column.m_Alignment = TextAlignment.Right Then ShowSortTextSize += 2
				If Column.m_Node.ChildCount > 0 Then

					If X >= Column.m_Rect.Left AndAlso X <= Column.m_Rect.Right + Column.m_Node.ChildrenSize Then
						If Y >= Column.m_Rect.Top AndAlso Y <= Column.m_Rect.Bottom Then

							ShowSortTextSize += 28

							Dim Width As Integer = Column.m_Rect.Width + Column.m_Node.ChildrenSize - ShowSortTextSize

							If Not m_TooltipColumn Is Column OrElse Not m_TooltipOLAPColUpperPart Then
								Me.ShowTooltip(Column, Nothing, Column.Caption, Width)
							End If

							m_TooltipColumn = Column : m_TooltipOLAPColUpperPart = True : Me.SetCursor(Column, X)

							Exit Sub

						ElseIf Y >= Column.m_Rect.Bottom AndAlso Y <= Column.m_Rect.Bottom + Column.m_Rect.Height AndAlso X <= Column.m_Rect.Right Then

							ShowSortTextSize += 28
							Dim Caption As String = m_ColGCHeaders.Item(Column.m_Node.Level).Caption

							If Not m_TooltipColumn Is Column OrElse m_TooltipOLAPColUpperPart Then
								Me.ShowTooltip(Column, Nothing, Caption, Column.m_Rect.Width - ShowSortTextSize)
							End If

							m_TooltipColumn = Column : m_TooltipOLAPColUpperPart = False : Me.SetCursor(Column, X) : Exit Sub

						End If
					End If
				ElseIf X >= Column.m_Rect.Left AndAlso X <= Column.m_Rect.Right Then
					If Y >= Column.m_Rect.Top AndAlso Y <= Column.m_Rect.Bottom Then
						If Not m_TooltipColumn Is Column Then
							Me.ShowTooltip(Column, Nothing, Column.Caption, Column.m_Rect.Width - ShowSortTextSize)
						End If

						m_TooltipColumn = Column : Me.SetCursor(Column, X) : Exit Sub
					End If
				End If
			Next
		End Sub
		''' <summary>
		''' Finds the header under the point, updates its tooltip, and then the resize cursor; a
		''' Nothing header still lets SetCursor check the OLAP tree edge.
		''' </summary>
		Private Sub SetCursorAndTooltip(ByVal Headers As Grid.TGHeaders, ByVal X As Integer, ByVal Y As Integer, Optional ByVal CaptionWithAggregation As Boolean = False)
			Dim Header As Grid.TGHeaders.TGHeader = Me.GetHeaderAtCoord(Headers, X, Y)
			Me.SetTooltip(Header, CaptionWithAggregation)
			Me.SetCursor(Header, X)
		End Sub
#End Region

	End Class

End Namespace
#End Region
