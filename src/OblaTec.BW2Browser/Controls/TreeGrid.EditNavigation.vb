' Handles cell editing and keyboard navigation in the tree grid, plus caption refresh when a
' translation changes. The column-move methods first commit the current edit through StopEdit.
' They then skip read-only columns, scroll so the target cell is visible, and reopen the editor
' through StartEdit; past either end they wrap to the adjacent row through
' ToNextRow/ToPreviousRow. The row movers resolve node indexes in m_RowNodes, expand collapsed
' ancestors when asked, and hand the scroll delta to UpdateCurrentRow. m_ChangingCell is held True
' while a cell change is in progress. The edited business item is opened, saved and closed through
' OpenEditBItem and CloseEditBItem.
Imports System.ComponentModel
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Enums
Imports OblaTec.BW2Browser.Tools
Imports OblaTec.BW2Browser.Infos
Imports OblaTec.BW2Browser.Forms
Imports OblaTec.BW2Browser.Controls.Grid
Imports OblaTec.BW2Browser.Controls.Grid.Filters

Namespace Controls
	Partial Public Class TreeGrid
		Inherits Forms.Control
		Implements IScrollable
		Implements IFilterable
		Implements IUpdatableGridInfo
		''' <summary>
		''' Fills properties of a newly created item from the configured default values: first the
		''' entries stored under the union key, then those stored under the item's business object
		''' GUID. Each value is expanded in two passes. ReplaceSQL resolves the known replacements.
		''' Any remaining "[{...}]" placeholder is then resolved against the container's item.
		''' Properties are written with OverrideReadOnly, so read-only properties also receive
		''' defaults.
		''' </summary>
		Private Sub SetDefaultValues(ByVal BItem As BusinessObjects.BusinessItem)
			If Me.m_DefaultValues IsNot Nothing AndAlso BItem IsNot Nothing Then
				Dim dicValues As SortedList
				Me.AddDefaultValues(dicValues, Me.m_DefaultValues.DefaultValuesUnionKey, BItem)
				Me.AddDefaultValues(dicValues, BItem.BusinessObject.GUID, BItem)
				If dicValues.Count > 0 Then
					' The replacement keys are matched case-insensitively; besides SelectedItemID,
					' every non-null cell of the current table row is offered as
					' "CurrentRow.<column name>".
					Dim replacements As System.Collections.IDictionary = New Generic.Dictionary(Of String, Object)(StringComparer.InvariantCultureIgnoreCase)
					replacements("SelectedItemID") = CStr(Me.SelectedItemID)
					Dim de As DictionaryEntry
					If Me.m_Table.CurrentRowIndex >= 0 And Me.m_Table.CurrentRowIndex < Me.m_Table.RowCount Then
						Dim i As Int32
						For i = 0 To Me.m_Table.Columns.Count - 1
							If Me.m_Table.GetValue(Me.m_Table.CurrentRowIndex, i) IsNot Nothing Then
								replacements("CurrentRow." & Me.m_Table.Columns.Column(i).Name) = Me.m_Table.GetValue(Me.m_Table.CurrentRowIndex, i)
							End If
						Next
					End If
					For Each de In dicValues
						Dim PropertyName As String
						Dim DefaultValue As String
						PropertyName = CStr(de.Key)
						DefaultValue = CStr(de.Value)
						' Folds "[{parent.x}]" into "[{x}]" before ReplaceSQL runs, so parent
						' references are resolved the same way as plain ones.
						DefaultValue = Microsoft.VisualBasic.Replace(DefaultValue, "[{parent.", "[{", 1, -1, CompareMethod.Text)
						DefaultValue = Me.ReplaceSQL(DefaultValue, False, replacements)
						If InStr(DefaultValue, "[{") > 0 Then
							Dim sNewValue As String = DefaultValue
							' InStr is 1-based. For "[{abc}]", iPosStart is 1 and iPosEnd is 6, so
							' Substring(2, 6-1-2) yields "abc", the text between the brackets.
							Dim iPosStart As Int32 = InStr(DefaultValue, "[{")
							Dim iPosEnd As Int32 = 0
							If iPosStart > 0 Then iPosEnd = InStr(iPosStart, DefaultValue, "}]")
							Do While iPosStart > 0 AndAlso iPosEnd > 0
								Dim sProp As String = DefaultValue.Substring(iPosStart + 1, iPosEnd - iPosStart - 2)
								Dim sPropInt As String = sProp
								If sPropInt.StartsWith("parent.", StringComparison.InvariantCultureIgnoreCase) Then sPropInt = sPropInt.Substring(7)
								Try
									Dim hierarchical As String = ""
									' Resolution order: the selected item ID, then a
									' getitemidbyguid expression through ReplaceSQL, then a
									' current-user statement, and finally a hierarchical value
									' read from the container's business item.
									If String.Equals(sPropInt, "selecteditemid", StringComparison.InvariantCultureIgnoreCase) Then
										hierarchical = Me.SelectedItemID
									ElseIf sPropInt.IndexOf("getitemidbyguid", StringComparison.InvariantCultureIgnoreCase) <> -1 Then
										hierarchical = Me.ReplaceSQL("[{" & sPropInt & "}]", True, Nothing)
									ElseIf Me.Container.BusinessItem.IsCurrentUserStatement(sPropInt) Then
										hierarchical = Me.Container.BusinessItem.GetCurrentUserValue(sPropInt, False)
									Else
										hierarchical = Me.Container.BusinessItem.GetHierarchicalValue(sPropInt)
									End If
									' The search runs over the unchanged DefaultValue while
									' substitutions accumulate in sNewValue, so positions stay
									' valid even when replacements change the length. A
									' placeholder whose lookup throws is simply left as written.
									sNewValue = Microsoft.VisualBasic.Replace(sNewValue, "[{" & sProp & "}]", hierarchical)
								Catch
								End Try
								' Continues scanning after the previous closing "}]". The loop
								' ends when no further "[{" opens or no matching "}]" follows it.
								iPosStart = InStr(iPosEnd, DefaultValue, "[{")
								If iPosStart > 0 Then iPosEnd = InStr(iPosStart, DefaultValue, "}]")
							Loop
							DefaultValue = sNewValue
						End If
						Try
							' A property that does not exist or rejects the value is skipped
							' silently, so one bad default does not stop the rest.
							BItem.Properties.Item(PropertyName).OverrideReadOnly(DefaultValue)
						Catch ex As Exception
						End Try
					Next
				End If
			End If
		End Sub
		''' <summary>
		''' Filter captions are updated without forcing a repaint. Header captions trigger a single
		''' Refresh if any of the six header collections held the changed key. Or is not
		''' short-circuiting, so every collection is always searched.
		''' </summary>
		Protected Overrides Sub OnPortalTranslationChanged(ByVal ID As Long, ByVal Key As String)
			Me.FindTranslationInFilters(Key)
			Dim needsRefresh As Boolean
			needsRefresh = Me.FindTranslationInHeaders(m_PoolHeaders, Key) Or needsRefresh
			needsRefresh = Me.FindTranslationInHeaders(Me.m_RowGCHeaders, Key) Or needsRefresh
			needsRefresh = Me.FindTranslationInHeaders(Me.m_ColGCHeaders, Key) Or needsRefresh
			needsRefresh = Me.FindTranslationInHeaders(Me.m_MeasuresHeaders, Key) Or needsRefresh
			needsRefresh = Me.FindTranslationInHeaders(Me.m_ColumnHeaders, Key) Or needsRefresh
			needsRefresh = Me.FindTranslationInHeaders(Me.m_HiddenHeaders, Key) Or needsRefresh
			If needsRefresh Then
				Me.Refresh()
			End If
		End Sub
		''' <summary>
		''' Returns True after updating the first header whose caption key matches
		''' (case-insensitive); later duplicates in the same collection are not updated. An empty
		''' collection or no match yields the default False.
		''' </summary>
		Private Function FindTranslationInHeaders(ByVal h As TGHeaders, ByVal Key As String) As Boolean
			Dim i As Int32
			Dim tgh As TGHeaders.TGHeader
			For i = 0 To h.Count - 1
				tgh = h.Item(i)
				If tgh.CaptionKey <> "" AndAlso String.Compare(tgh.CaptionKey, Key, True) = 0 Then
					tgh.SetCaption()
					Return True
				End If
			Next
		End Function
		Private Sub FindTranslationInFilters(ByVal Key As String)
			Dim fc As FilterControl
			For Each fc In m_FilterControls
				If fc.CaptionKey <> "" AndAlso String.Compare(fc.CaptionKey, Key, True) = 0 Then
					fc.SetCaption()
				End If
			Next
		End Sub
		''' <summary>
		''' When focus leaves the editor during an active edit, the value is committed and the
		''' edited item saved and closed. Otherwise the idle editor is disposed and the field
		''' cleared, so a new one must be created before the next edit.
		''' </summary>
		Private Sub m_EditControl_DeActivate(ByVal sender As Forms.Control, ByVal NextActive As Forms.Control) Handles m_EditControl.DeActivate
			Me.m_LastCanReceiveFocus = True
			If Me.m_Editing Then
				Me.StopEdit(True)
				Me.CloseEditBItem()
			Else
				Me.m_EditControl.Dispose()
				Me.m_EditControl = Nothing
			End If
		End Sub
		''' <summary>
		''' Marks a deactivation that should not count as a normal focus loss; the DeActivate
		''' handler sets the flag back to True.
		''' </summary>
		Private Sub m_EditControl_IgnoreDeActivate(ByVal sender As Forms.Control, ByVal NextActive As Forms.Control) Handles m_EditControl.IgnoreDeActivate
			Me.m_LastCanReceiveFocus = False
		End Sub
		''' <summary>
		''' Opens the row item identified by m_EditID through the container's item. Silent is set so
		''' that editing it does not raise its own prompts.
		''' </summary>
		Private Sub OpenEditBItem()
			Me.m_EditBItem = Me.Container.BusinessItem.OpenItem(Me.m_EditID, BusinessItem.OpenStyle.Normal, boi:=Nothing)
			Me.m_EditBItem.Silent = True
		End Sub
		''' <summary>
		''' Saves only when the item reports changes. m_IgnoreCloseEditItem is held True for the
		''' duration so close notifications raised by the save can be told apart. On failure,
		''' solution developers see the raw exception text and other users see a translated message.
		''' The error is logged and the data reloaded so the grid shows stored values. The Finally
		''' block always clears the flag and passes the field to CloseBItem; after a successful save
		''' that field is already Nothing.
		''' </summary>
		Private Sub CloseEditBItem()
			If Me.m_EditBItem IsNot Nothing Then
				Try
					Me.m_IgnoreCloseEditItem = True
					If Me.m_EditBItem.NeedsSave Then
						Me.m_EditBItem.SaveAndClose()
						Me.m_EditBItem = Nothing
					End If
				Catch ex As Exception
					If Me.IsUserSolutionDeveloper Then
						Me.BalloonBox(ex.Message, Me.m_txtTitleBW2Notification, "msgbox2", Nothing, Nothing)
					Else
						Dim Message As String = Me.GetCaptionByKey("BW2CouldNotCloseBItem")
						Me.BalloonBox(Message, Me.m_txtTitleBW2Notification, "msgbox2", Nothing, Nothing)
					End If
					Me.m_Portal.Trace.Log(ex, Me)
					Me.RefreshDataInner(False, True)
				Finally
					Me.m_IgnoreCloseEditItem = False
					Me.CloseBItem(Me.m_EditBItem)
				End Try
			End If
		End Sub
		''' <summary>
		''' Moves editing one editable column to the left, skipping read-only columns. From the
		''' first editable column it wraps to the last editable column of the previous row, but only
		''' once m_EditColumnFound shows an editable column was already reached.
		''' </summary>
		Friend Sub ToPreviousColumn()
			Me.m_ChangingCell = True
			Me.StopEdit(True)
			Dim i1 As Int32 = 0
			Dim i As Int32
			For i = 0 To Me.m_ColumnHeaders.Count - 1
				If Me.m_ColumnHeaders.Item(i) Is Me.m_CellHeader Then
					If i = 0 Then
						If Me.m_EditColumnFound Then
							Dim j As Int32 = Me.m_ColumnHeaders.Count - 1
							' Finds the last non-read-only column. The scan stops at index 1, so j
							' = 0 means there is no wrap target.
							Do While j > 0 AndAlso Me.m_ColumnHeaders.Item(j).ReadOnly
								j = j - 1
							Loop
							If j > 0 AndAlso Me.m_Table.CurrentRowIndex > 0 Then
								' ToPreviousRow returns the node index it moved to. A positive
								' index selects column j and scrolls fully right; otherwise the
								' view is scrolled fully left.
								i1 = Me.ToPreviousRow(False, False, True)
								If Me.m_CellRow IsNot Nothing Then
									If i1 > 0 Then
										Me.m_CellHeader = Me.m_ColumnHeaders.Item(j)
										If Me.m_ScrollH.Visible Then Me.m_ScrollH.Value = Me.m_ScrollH.Max
									Else
										If Me.m_ScrollH.Visible Then Me.m_ScrollH.Value = Me.m_ScrollH.Min
									End If
									Me.StartEdit(False, True, Nothing, False)
									Exit For
								End If
							End If
						End If
						Exit Sub
					Else
						Dim AddWidth As Int32 = 0
						Dim iCheckLoc As Int32 = i - 1
						' Relative widths are used for auto-sized columns except in OLAP style,
						' matching how those columns are laid out.
						Dim abAutoSizeColumns As Boolean = Me.AutosizeColumns AndAlso Me.m_Style <> StyleTypes.OLAP
						Dim iDifference As Int32 = 0
						If abAutoSizeColumns Then
							iDifference = Me.m_ColumnHeaders.GetDifference(0)
						End If
						' AddWidth sums the widths of the target column and every read-only column
						' skipped on the way. This is how far the new cell's left edge sits left
						' of the current column.
						If iCheckLoc >= 0 Then
							If abAutoSizeColumns Then
								AddWidth += Me.m_ColumnHeaders.Item(iCheckLoc).GetWidthRelative(0, iDifference)
							Else
								AddWidth += Me.m_ColumnHeaders.Item(iCheckLoc).GetWidth()
							End If
						End If
						Do While iCheckLoc >= 0 AndAlso Me.m_ColumnHeaders.Item(iCheckLoc).ReadOnly
							iCheckLoc -= 1
							If iCheckLoc >= 0 Then
								If abAutoSizeColumns Then
									AddWidth += Me.m_ColumnHeaders.Item(iCheckLoc).GetWidthRelative(0, iDifference)
								Else
									AddWidth += Me.m_ColumnHeaders.Item(iCheckLoc).GetWidth()
								End If
							End If
						Loop
						If iCheckLoc < 0 Then
							If Not Me.m_EditColumnFound Then Exit Sub
							Dim j As Int32 = Me.m_ColumnHeaders.Count - 1
							Do While j > 0 AndAlso Me.m_ColumnHeaders.Item(j).ReadOnly
								j = j - 1
							Loop
							If j <= 0 OrElse Me.m_Table.CurrentRowIndex <= 0 Then Exit Sub
							i1 = Me.ToPreviousRow(False, False, True)
							If Me.m_CellRow Is Nothing Then Exit Sub
							If i1 > 0 Then
								Me.m_CellHeader = Me.m_ColumnHeaders.Item(j)
								If Me.m_ScrollH.Visible Then Me.m_ScrollH.Value = Me.m_ScrollH.Max
							Else
								If Me.m_ScrollH.Visible Then Me.m_ScrollH.Value = Me.m_ScrollH.Min
							End If
						Else
							Me.m_EditColumnFound = True
							Me.m_CellHeader = Me.m_ColumnHeaders.Item(iCheckLoc)
							If Me.m_ScrollH.Visible Then
								' iLeft is where scrollable columns begin: header left, plus row
								' indentation in Normal style, plus the fixed columns' widths.
								' Example: column i at left 300, AddWidth 120 and iLeft 200 give a
								' new left edge of 180. That edge is hidden, so the scroll value
								' drops by 120 - (300 - 200) = 20.
								Dim iLeft As Int32
								If Me.m_Style = StyleTypes.Normal Then
									iLeft = Me.m_HeadersRect.Left + Me.GetRowIndention(Me.m_RowGCHeaders.Count)
								Else
									iLeft = Me.m_HeadersRect.Left
								End If
								Dim j As Int32
								For j = 0 To Math.Min(Me.m_FixColumns, Me.m_ColumnHeaders.Count) - 1
									iLeft += Me.m_ColumnHeaders.Item(j).m_Rect.Width
								Next
								If Me.m_ColumnHeaders.Item(i).m_Rect.Left - AddWidth < iLeft Then
									Me.m_ScrollH.Value -= AddWidth - (Me.m_ColumnHeaders.Item(i).m_Rect.Left - iLeft)
									Me.CheckScrollHorizontal()
								End If
							End If
						End If
						Me.StartEdit(False, True, Nothing, False)
					End If
					Exit For
				End If
			Next
			m_ChangingCell = False
		End Sub
		''' <summary>
		''' Mirror of ToPreviousColumn: moves editing one editable column to the right. From the
		''' last column it wraps to the first editable column of the next row, provided a following
		''' row exists.
		''' </summary>
		Friend Sub ToNextColumn()
			Me.m_ChangingCell = True
			Me.StopEdit(True)
			Dim i1 As Int32 = 0
			Dim i As Int32
			For i = 0 To Me.m_ColumnHeaders.Count - 1
				If Me.m_ColumnHeaders.Item(i) Is Me.m_CellHeader Then
					If i = Me.m_ColumnHeaders.Count - 1 Then
						If Me.m_EditColumnFound Then
							Dim j As Int32
							j = 0
							Do While j < Me.m_ColumnHeaders.Count AndAlso Me.m_ColumnHeaders.Item(j).ReadOnly
								j += 1
							Loop
							If j < Me.m_ColumnHeaders.Count AndAlso Me.m_Table.CurrentRowIndex < Me.m_Table.RowCount - 1 Then
								i1 = Me.ToNextRow(False, False, True)
								If Me.m_CellRow IsNot Nothing Then
									If i1 > 0 Then
										Me.m_CellHeader = Me.m_ColumnHeaders.Item(j)
										If Me.m_ScrollH.Visible Then Me.m_ScrollH.Value = Me.m_ScrollH.Min
									Else
										If Me.m_ScrollH.Visible Then Me.m_ScrollH.Value = Me.m_ScrollH.Max
									End If
									Me.StartEdit(True, False, Nothing, False)
									Exit For
								End If
							End If
						End If
						Exit Sub
					Else
						Dim AddWidth As Int32
						' When leaving a fixed column, scrolling is reset so the first scrollable
						' column is in view.
						If i < Me.m_FixColumns Then Me.m_ScrollH.Value = 0
						Dim iCheckLoc As Int32 = i + 1
						Dim abAutoSizeColumns As Boolean = Me.AutosizeColumns AndAlso Me.m_Style <> StyleTypes.OLAP
						Dim iDifference As Int32 = 0
						If abAutoSizeColumns Then
							iDifference = Me.m_ColumnHeaders.GetDifference(0)
						End If
						Dim iColumnLeft As Int32
						' Widths are only gathered while the horizontal scroll bar is shown,
						' because they are used only to scroll. iColumnLeft is the left edge of
						' the column immediately right of the current one.
						If Me.m_ScrollH.Visible AndAlso iCheckLoc < Me.m_ColumnHeaders.Count Then
							If abAutoSizeColumns Then
								AddWidth += Me.m_ColumnHeaders.Item(iCheckLoc).GetWidthRelative(0, iDifference)
							Else
								AddWidth += Me.m_ColumnHeaders.Item(iCheckLoc).GetWidth()
							End If
							iColumnLeft = Me.m_ColumnHeaders.Item(iCheckLoc).m_Rect.Left
						End If
						Do While iCheckLoc < Me.m_ColumnHeaders.Count AndAlso Me.m_ColumnHeaders.Item(iCheckLoc).ReadOnly
							iCheckLoc += 1
							If Me.m_ScrollH.Visible AndAlso iCheckLoc < Me.m_ColumnHeaders.Count Then
								If abAutoSizeColumns Then
									AddWidth += Me.m_ColumnHeaders.Item(iCheckLoc).GetWidthRelative(0, iDifference)
								Else
									AddWidth += Me.m_ColumnHeaders.Item(iCheckLoc).GetWidth()
								End If
							End If
						Loop
						If iCheckLoc >= Me.m_ColumnHeaders.Count Then
							If Not Me.m_EditColumnFound Then Exit Sub
							Dim j As Int32
							j = 0
							Do While j < Me.m_ColumnHeaders.Count AndAlso Me.m_ColumnHeaders.Item(j).ReadOnly
								j += 1
							Loop
							If j >= Me.m_ColumnHeaders.Count OrElse Me.m_Table.CurrentRowIndex >= Me.m_Table.RowCount - 1 Then Exit Sub
							i1 = Me.ToNextRow(False, False, True)
							If Me.m_CellRow Is Nothing Then Exit Sub
							If i1 > 0 Then
								Me.m_CellHeader = Me.m_ColumnHeaders.Item(j)
								If Me.m_ScrollH.Visible Then Me.m_ScrollH.Value = Me.m_ScrollH.Min
							Else
								If Me.m_ScrollH.Visible Then Me.m_ScrollH.Value = Me.m_ScrollH.Max
							End If
						Else
							Me.m_EditColumnFound = True
							Me.m_CellHeader = Me.m_ColumnHeaders.Item(iCheckLoc)
							If Me.m_ScrollH.Visible Then
								' The visible right edge excludes the vertical scroll bar.
								' Example: iColumnLeft 500, AddWidth 150 and iRight 600 mean the
								' cell overflows by 50, so the scroll value grows by 50.
								Dim iRight As Int32 = Me.m_DataRect.Right
								If Me.m_ScrollV.Visible Then iRight -= Me.m_ScrollV.Size.Width
								If iColumnLeft + AddWidth > iRight Then
									Me.m_ScrollH.Value += iColumnLeft + AddWidth - iRight
									Me.CheckScrollHorizontal()
								End If
							End If
						End If
						Me.StartEdit(True, False, Nothing, False)
					End If
					Exit For
				End If
			Next
			m_ChangingCell = False
		End Sub
		''' <summary>
		''' Moves the edit to the same column of the next row, expanding collapsed parents as
		''' needed. m_ChangingCell is cleared before StartEdit, unlike in the column methods.
		''' </summary>
		Friend Sub EditNextRow()
			If Me.NextRowAvailable(False) Then
				Me.m_ChangingCell = True
				Me.StopEdit(False)
				Me.ToNextRow(False, False, True)
				Me.m_ChangingCell = False
				Me.StartEdit(True, False, Nothing, False)
			End If
		End Sub
		Friend Sub EditPreviousRow()
			If Me.PrevRowAvailable(False) Then
				Me.m_ChangingCell = True
				Me.StopEdit(False)
				Me.ToPreviousRow(False, False, True)
				Me.m_ChangingCell = False
				Me.StartEdit(False, True, Nothing, False)
			End If
		End Sub
		''' <summary>
		''' Finds the last data row. It descends from the root through last children: in
		''' Hierarchical style only until it reaches a node with data, otherwise down to the deepest
		''' leaf. It then steps back until a node with a DataLink is reached. A next row exists
		''' whenever that last row is not the current node.
		''' </summary>
		Private Function NextRowAvailable(Optional ByVal RespectExpanded As Boolean = False) As Boolean
			Dim iNextRow As Int32
			If Me.m_RowNodes.Item(0).ChildCount = 0 Then Return False
			iNextRow = 0
			Do While Me.m_RowNodes.Item(iNextRow).DataLink < 0 OrElse Me.m_Style <> StyleTypes.Hierarchical
				If Me.m_RowNodes.Item(iNextRow).ChildCount = 0 Then Exit Do
				iNextRow = Me.m_RowNodes.Item(iNextRow).Children(Me.m_RowNodes.Item(iNextRow).ChildCount - 1)
			Loop
			Do While Me.m_RowNodes.Item(iNextRow).DataLink < 0
				iNextRow = Me.m_RowNodes.Item(iNextRow).PrevHierarchal(RespectExpanded)
			Loop
			Return iNextRow <> Me.m_CurrentNodeIndex
		End Function
		''' <summary>
		''' Mirror of NextRowAvailable. It finds the first data row through first children and
		''' NextHierarchal, and reports whether the current node differs from it.
		''' </summary>
		Private Function PrevRowAvailable(Optional ByVal RespectExpanded As Boolean = False) As Boolean
			Dim iPrevRow As Int32
			If Me.m_RowNodes.Item(0).ChildCount = 0 Then Return False
			iPrevRow = 0
			Do While Me.m_RowNodes.Item(iPrevRow).DataLink < 0 OrElse Me.m_Style <> StyleTypes.Hierarchical
				If Me.m_RowNodes.Item(iPrevRow).ChildCount = 0 Then Exit Do
				iPrevRow = Me.m_RowNodes.Item(iPrevRow).Children(0)
			Loop
			Do While Me.m_RowNodes.Item(iPrevRow).DataLink < 0
				iPrevRow = Me.m_RowNodes.Item(iPrevRow).NextHierarchal(RespectExpanded)
			Loop
			Return iPrevRow <> Me.m_CurrentNodeIndex
		End Function
		''' <summary>
		''' Moves to the next row and returns its node index, or -1 if none. With Control held
		''' during an arrow key, only the keyboard cursor m_KeyPressedNodeIndex moves; the selection
		''' does not. scrolled collects the pixel amount the view must move.
		''' </summary>
		Private Function ToNextRow(Optional ByVal ShiftPressed As Boolean = False, Optional ByVal ControlPressed As Boolean = False, Optional ByVal ExpandIfNecessary As Boolean = False) As Int32
			Dim scrolled As Int32 = 0
			Dim NextRow As Int32 = -1
			If ControlPressed AndAlso Me.m_KeyPressed <> KeyPressed.None AndAlso Me.m_KeyPressedNodeIndex <> -1 Then
				NextRow = Me.m_KeyPressedNodeIndex
			Else
				Me.SetCurrentNodeIndex()
				NextRow = Me.m_CurrentNodeIndex
			End If
			' With no current row, the target is the last visible node: the scroll amount jumps to
			' the bottom, the path descends through expanded last children, and it backs up to a
			' usable node.
			If NextRow < 0 Then
				Dim n As TGNodes.Node
				n = Me.m_RowNodes.Item(0)
				If n.ChildCount > 0 Then
					scrolled = Me.m_ScrollV.Max - Me.m_ScrollV.Value
					NextRow = n.Children(n.ChildCount - 1)
					Do While Me.m_RowNodes.Item(NextRow).Expanded AndAlso Me.m_RowNodes.Item(NextRow).ChildCount <> 0
						NextRow = Me.m_RowNodes.Item(NextRow).Children(Me.m_RowNodes.Item(NextRow).ChildCount - 1)
					Loop
					NextRow = Me.GetPreviousNodeIndex(NextRow, True, 0)
				End If
			Else
				scrolled += Me.m_RowNodes.Item(NextRow).Size
				Dim scrolledNext As Int32 = scrolled
				' Passing Not ExpandIfNecessary means collapsed branches are skipped unless
				' expansion was requested. In SingleExpanded behaviour, only the current row's
				' height is scrolled, not the extra distance GetNextNodeIndex counted.
				NextRow = Me.GetNextNodeIndex(Me.m_RowNodes.Item(NextRow).NextHierarchal(Not ExpandIfNecessary), Not ExpandIfNecessary, scrolledNext)
				If Me.m_BehaviourStyle <> BehaviourStyleTypes.SingleExpanded Then scrolled = scrolledNext
				If ExpandIfNecessary AndAlso NextRow >= 0 Then
					Dim i As Int32 = Me.m_RowNodes.Item(NextRow).ParentIndex
					' Expands every collapsed ancestor up to, but not including, the root at index
					' 0, then recalculates the scroll range because the row heights changed.
					Do While i > 0
						If Not Me.m_RowNodes.Item(i).Expanded Then ExpandIndex(Me.m_RowNodes, i)
						i = Me.m_RowNodes.Item(i).ParentIndex
					Loop
					Me.CalcScrollVertical()
				End If
			End If
			If NextRow <> -1 Then Me.m_KeyPressedNodeIndex = NextRow
			' Control+Up/Down only scrolls when the cursor row is off-screen, then relays out and
			' repaints. Every other case goes through UpdateCurrentRow with the accumulated scroll
			' delta.
			If ControlPressed AndAlso (m_KeyPressed = KeyPressed.Down OrElse Me.m_KeyPressed = KeyPressed.Up) Then
				Dim nextrowindex As Int32 = Me.m_Table.CurrentRowIndex
				If Me.m_KeyPressedNodeIndex >= 0 AndAlso Me.m_KeyPressedNodeIndex < Me.m_RowNodes.Count Then
					nextrowindex = Me.m_RowNodes.Item(Me.m_KeyPressedNodeIndex).DataLink
				End If
				If Me.IsRowVisible(nextrowindex) = False AndAlso Me.m_ScrollV.Visible Then
					Me.m_ScrollV.Value += scrolled
					Me.CheckScrollVertical()
				End If
				Me.OnResize(Me.Position, Me.Size)
				Me.Refresh()
			Else
				Me.UpdateCurrentRow(NextRow, ShiftPressed, ControlPressed, scrolled, False)
			End If
			Return NextRow
		End Function
		''' <summary>
		''' Mirror of ToNextRow that moves up. sc is negative, for example minus the current row's
		''' height. With no current row it scrolls back to the top, by minus the current scroll
		''' value, and starts from the first child node.
		''' </summary>
		Private Function ToPreviousRow(Optional ByVal ShiftPressed As Boolean = False, Optional ByVal ControlPressed As Boolean = False, Optional ByVal ExpandIfNecessary As Boolean = False) As Int32
			Dim sc As Int32 = 0
			Dim PrevRow As Int32 = -1
			If ControlPressed AndAlso Me.m_KeyPressed <> KeyPressed.None AndAlso Me.m_KeyPressedNodeIndex <> -1 Then
				PrevRow = Me.m_KeyPressedNodeIndex
			Else
				Me.SetCurrentNodeIndex()
				PrevRow = Me.m_CurrentNodeIndex
			End If
			If PrevRow < 0 Then
				Dim n As TGNodes.Node
				n = Me.m_RowNodes.Item(0)
				If n.ChildCount > 0 Then
					sc = -Me.m_ScrollV.Value
					PrevRow = Me.GetNextNodeIndex(n.Children(0), True, sc)
				End If
			Else
				sc = sc - Me.m_RowNodes.Item(PrevRow).Size
				PrevRow = Me.GetPreviousNodeIndex(Me.m_RowNodes.Item(PrevRow).PrevHierarchal(Not ExpandIfNecessary), Not ExpandIfNecessary, sc)
				If ExpandIfNecessary Then
					Dim i As Int32 = Me.m_RowNodes.Item(PrevRow).ParentIndex
					Do While i > 0
						If Not Me.m_RowNodes.Item(i).Expanded Then ExpandIndex(Me.m_RowNodes, i)
						i = Me.m_RowNodes.Item(i).ParentIndex
					Loop
					Me.CalcScrollVertical()
				End If
			End If
			If PrevRow <> 0 Then Me.m_KeyPressedNodeIndex = PrevRow
			If ControlPressed AndAlso (m_KeyPressed = KeyPressed.Down OrElse Me.m_KeyPressed = KeyPressed.Up) Then
				Dim nextrowindex As Int32 = Me.m_Table.CurrentRowIndex
				If Me.m_KeyPressedNodeIndex >= 0 AndAlso Me.m_KeyPressedNodeIndex < Me.m_RowNodes.Count Then
					nextrowindex = Me.m_RowNodes.Item(Me.m_KeyPressedNodeIndex).DataLink
				End If
				If Me.IsRowVisible(nextrowindex) = False AndAlso Me.m_ScrollV.Visible Then
					Me.m_ScrollV.Value += sc
					Me.CheckScrollVertical()
				End If
				Me.OnResize(Me.Position, Me.Size)
				Me.Refresh()
			Else
				Me.UpdateCurrentRow(PrevRow, ShiftPressed, ControlPressed, sc, False)
			End If
			Return PrevRow
		End Function
		''' <summary>
		''' Returns the editor's bounds inside the current cell: 1 pixel in from the left and top
		''' edges and 2 pixels narrower. Without a current cell header or row it is empty.
		''' </summary>
		Private Function GetInputRectangle() As System.Drawing.Rectangle
			If Me.m_CellHeader Is Nothing OrElse Me.m_CellRow Is Nothing Then Return New Rectangle(0, 0, 0, 0)
			Dim r As New Rectangle(Me.m_CellHeader.m_Rect.Left + 1, Me.m_CellRow.m_Rect.Top + 1, Me.m_CellHeader.m_Rect.Width - 2, Me.m_CellRow.m_Rect.Height)
			' Indented columns in Hierarchical style shift right by the node's level indentation,
			' except in the Outlook drawing styles.
			If Me.m_Style = StyleTypes.Hierarchical AndAlso Me.m_CellHeader.m_Indent Then
				If Me.m_DrawingStyle <> DrawingStyleTypes.Outlook AndAlso Me.m_DrawingStyle <> DrawingStyleTypes.OutlookBigIcons Then
					Dim indention As Int32 = Me.GetRowIndention(Me.m_CellRow.m_Node.Level)
					r.X += indention
					r.Width -= indention
				End If
			End If
			' CInt(True) is -1 in Visual Basic, so Math.Abs turns a visible scroll bar into 1 and
			' subtracts its size. The rectangle is clipped so the editor never covers the scroll
			' bars.
			r.Intersect(New Rectangle(Me.m_DataRect.Left, Me.m_DataRect.Top, Me.m_DataRect.Width - Math.Abs(CInt(Me.m_ScrollV.Visible)) * Me.m_ScrollV.Size.Width, Me.m_DataRect.Height - Math.Abs(CInt(Me.m_ScrollH.Visible)) * Me.m_ScrollH.Size.Height))
			Return r
		End Function
		''' <summary>
		''' Normally the edited property is the header's field name. For the ID column shown through
		''' a translation without a backslash, it is instead the first placeholder of the business
		''' object's display format. Example: a format "[{Name}]" gives "Name".
		''' </summary>
		Private Function GetEditPropertyName(ByVal BOInfo As BusinessObjectInfo, ByVal BOID As Int64) As String
			Dim PropertyName As String
			PropertyName = Me.m_CellHeader.FieldName
			If Me.m_CellHeader.Translation <> "" AndAlso InStr(Me.m_CellHeader.Translation, "\") <= 0 AndAlso String.Equals(PropertyName, m_IDColumn, StringComparison.InvariantCultureIgnoreCase) Then
				If BOInfo Is Nothing AndAlso BOID <> 0 AndAlso Me.m_Portal.ConfigurationInfo.BusinessObjectInfos.Exists(BOID) Then
					BOInfo = Me.m_Portal.ConfigurationInfo.BusinessObjectInfos(BOID)
				End If
				If BOInfo IsNot Nothing Then
					Dim desiredFormat As String
					desiredFormat = Me.m_CellHeader.m_TranslateFormat
					Dim stringstart As Int32
					Dim StringEnd As Int32
					' An empty format means the medium default. "picturename" builds a placeholder
					' from the picture-name property; a stream property match is checked second
					' and so takes precedence.
					If desiredFormat = "" OrElse String.Equals(desiredFormat, "medium", StringComparison.InvariantCultureIgnoreCase) Then
						desiredFormat = BOInfo.CacheDefaultFormatMedium
					ElseIf String.Equals(desiredFormat, "short", StringComparison.InvariantCultureIgnoreCase) Then
						desiredFormat = BOInfo.CacheDefaultFormatShort
					ElseIf String.Equals(desiredFormat, "long", StringComparison.InvariantCultureIgnoreCase) Then
						desiredFormat = BOInfo.CacheDefaultFormatLong
					ElseIf String.Equals(desiredFormat, "picturename", StringComparison.InvariantCultureIgnoreCase) Then
						desiredFormat = ""
						Dim pinfo As PropertyInfo
						Try
							Dim i As Int32
							For i = 0 To BOInfo.PropertyInfos.Count - 1
								pinfo = BOInfo.PropertyInfos.Item(i)
								If pinfo.m_ContentType = PropertyInfo.ContentType.ctPictureName Then
									desiredFormat = "[{" & pinfo.m_Name & "}]"
									Exit For
								End If
							Next
							For i = 0 To BOInfo.StreamPropertyInfos.Count - 1
								pinfo = BOInfo.StreamPropertyInfos.Item(i)
								If pinfo.m_ContentType = PropertyInfo.ContentType.ctPictureName Then
									desiredFormat = "[{" & pinfo.m_Field & "_" & pinfo.m_Name & "}]"
									Exit For
								End If
							Next
						Catch
						End Try
					End If
					PropertyName = Microsoft.VisualBasic.Replace(PropertyName, "[{currentlanguage}]", Format(Me.m_Portal.User(0), "00"), 1, -1, CompareMethod.Text)
					stringstart = desiredFormat.IndexOf("[{")
					StringEnd = desiredFormat.LastIndexOf("}]")
					If stringstart > -1 AndAlso StringEnd > -1 Then
						PropertyName = desiredFormat.Substring(stringstart + 2, StringEnd - stringstart - 2)
					End If
				End If
			End If
			' "[{currentlanguage}]" is replaced, case-insensitively, by Me.m_Portal.User(0)
			' formatted to two digits; for example, 7 becomes "07". A null result is returned as
			' an empty string.
			PropertyName = Microsoft.VisualBasic.Replace(PropertyName, "[{currentlanguage}]", Format(Me.m_Portal.User(0), "00"), 1, -1, CompareMethod.Text)
			Return If(PropertyName, "")
		End Function
		''' <summary>
		''' Creates m_EditProp for a stream property by finding the first definition row whose name
		''' matches case-insensitively and taking its data type. With no matching row, m_EditProp
		''' keeps its previous value. If reading the table fails, it is cleared.
		''' </summary>
		Private Sub SetEditItemStreamProperty(ByVal PropertyName As String)
			If Me.m_StreamPropertyDefinitionTable IsNot Nothing Then
				Try
					Dim t As Tools.Table = Me.m_StreamPropertyDefinitionTable
					Dim i As Int32
					For i = 0 To t.RowCount - 1
						If String.Equals(CStr(t.GetValue(i, "PropertyName")), PropertyName, StringComparison.InvariantCultureIgnoreCase) Then
							Dim iDatatype As BusinessProperty.BusinessPropertyDataTypeEnum
							iDatatype = CType(CInt(t.GetValue(i, "Datatype")), OblaTec.BW2Browser.BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum)
							Me.m_EditProp = New BusinessProperty(PropertyName, iDatatype, Me.m_Portal, Nothing)
							Exit For
						End If
					Next
					t = Nothing
				Catch
					Me.m_EditProp = Nothing
				End Try
			End If
		End Sub
	End Class
End Namespace
