' Saves and restores per-grid user state as binary blobs in UserSettings: filter values, expanded
' nodes, OLAP filter columns and OLAP column widths, mostly under keys built from GUID plus a
' suffix. It also routes keyboard focus to a search box, lets the user drag a hierarchical row,
' and lets the user drag headers between the pool, group, measure and column lists. A row drag
' begins in StartMovingHierarchicalRow, which fills the m_MoveRow* fields. MovingHierarchicalRow
' then reads and updates those fields while it repaints the ghost row. A header drag runs
' StartMoving, then MovingHeaders on each mouse move, then StopMoving. These share m_MoveBox,
' m_MovePic, m_MoveOffset, m_MoveHeader, m_DestHeader and m_InsertBefore.
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Tools
Imports OblaTec.BW2Browser.Infos
Imports OblaTec.BW2Browser.Controls.Grid.Filters
Imports OblaTec.BW2Browser.Controls.Grid
Imports OblaTec.BW2Browser.Forms
Imports System.ComponentModel.Design
Imports System.ComponentModel

Namespace Controls
Partial Public Class TreeGrid
	Inherits OblaTec.BW2Browser.Forms.Control
	Implements IScrollable
	Implements IFilterable
	Implements IUpdatableGridInfo

	''' <summary>
	''' Writes an Int32 count and then, for each filter control that has a Prop, a marker byte. The
	''' marker is 0 when there is no GUID, or 255 followed by the GUID string. After the marker
	''' comes the value, encoded by data type: dates as Int64 ticks, decimals as Double, strings and
	''' GUIDs as String, integers and IDs as Int64. Data types outside these cases write no value
	''' bytes.
	''' </summary>
	Private Sub SaveUserFilters()
		' Without a GUID there is no settings key to store under, so nothing is saved.
		If GUID = "" Then Return
		Dim MS As New IO.MemoryStream()
		Dim BW As New IO.BinaryWriter(MS)
		Try
			BW.Write(m_FilterControls.Count)
			For Each fc As FilterControl In m_FilterControls
				If fc.Prop Is Nothing Then Continue For
				If fc.m_GUID = "" Then
					BW.Write(CByte(0))
				Else
					BW.Write(CByte(255))
					BW.Write(fc.m_GUID)
				End If
				Dim Value As Object = fc.Prop.Value
				Select Case fc.Prop.DataType
					Case BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean
						' CByte of a Boolean gives 255 for True and 0 for False.
						BW.Write(CByte(CBool(Value)))
					Case BusinessProperty.BusinessPropertyDataTypeEnum.tDate
						BW.Write(CDate(Value).Ticks)
					Case BusinessProperty.BusinessPropertyDataTypeEnum.tDecimal
						BW.Write(CDbl(Value))
					Case BusinessProperty.BusinessPropertyDataTypeEnum.tString, BusinessProperty.BusinessPropertyDataTypeEnum.tGUID
						BW.Write(CStr(Value))
					Case BusinessProperty.BusinessPropertyDataTypeEnum.tInteger, BusinessProperty.BusinessPropertyDataTypeEnum.tID
						BW.Write(CLng(Value))
				End Select
			Next
			UserSettings.SetValue(GUID & "Filters", MS.ToArray())
		Finally
			BW.Close()
			MS.Close()
		End Try
	End Sub

	''' <summary>
	''' m_UserExpandeds is reset first, so an empty GUID or a missing key leaves no expanded keys.
	''' The blob layout matches SaveUserExpanded: an Int32 version, a behaviour byte, then either
	''' the row and column keys or a count followed by that many keys.
	''' </summary>
	Friend Sub LoadUserExpanded(ByVal Name As String)
		m_UserExpandeds = New Hashtable()
		If GUID = "" Then Return
		Dim SingleexpandedKey As String = GUID & "Expanded"
		' The GUID & "Expanded" key is deleted whenever it exists, before the blob under Name is
		' read.
		If UserSettings.KeyExists(SingleexpandedKey) Then UserSettings.RemoveValue(SingleexpandedKey)
		If UserSettings.KeyExists(Name) Then
			Dim MS As New IO.MemoryStream(UserSettings.GetBytes(Name))
			Dim BR As New IO.BinaryReader(MS)
			' A negative version skips the rest of the blob; SaveUserExpanded writes 0.
			Dim Version As Integer = BR.ReadInt32()
			If Version >= 0 Then
				Dim BehaviourStyle As Byte = BR.ReadByte()
				' Any nonzero byte selects the single-expanded layout; SaveUserExpanded writes 255
				' for it.
				If BehaviourStyle <> 0 Then
					m_SingleExpandedKeyRow = BR.ReadString()
					m_SingleExpandedKeyCol = BR.ReadString()
				Else
					Dim Count As Integer = BR.ReadInt32()
					For I As Integer = 0 To Count - 1
						Dim itm As String = BR.ReadString()
						' Hashtable.Add throws on a duplicate key, so a blob that lists the same
						' key twice fails here.
						m_UserExpandeds.Add(itm, itm)
					Next
					m_SingleExpandedKeyRow = ""
					m_SingleExpandedKeyCol = ""
				End If
			End If
			BR.Close()
			MS.Close()
		End If
	End Sub

	''' <summary>
	''' Does not check GUID, so the caller chooses Name. Writes version 0, then either byte 255 with
	''' the row and column keys (SingleExpanded), or byte 0 with a count and the expanded keys.
	''' </summary>
	Friend Sub SaveUserExpanded(ByVal Name As String)
		Dim MS As New IO.MemoryStream()
		Dim BW As New IO.BinaryWriter(MS)
		BW.Write(0)
		If m_BehaviourStyle = BehaviourStyleTypes.SingleExpanded Then
			BW.Write(CByte(255))
			' BinaryWriter.Write(String) throws on Nothing, so Nothing keys are written as empty
			' strings.
			BW.Write(If(m_SingleExpandedKeyRow, ""))
			BW.Write(If(m_SingleExpandedKeyCol, ""))
		Else
			BW.Write(CByte(0))
			' The count is known only after the loop, so a placeholder Int32 is written and its
			' position is remembered. For example, with three keys, 0 is written at StreamPos,
			' then the three strings follow, then 3 is written over the placeholder and the
			' position returns to the end.
			Dim StreamPos As Long = MS.Position
			BW.Write(0)
			Dim Count As Integer = 0
			For Each Expanded As DictionaryEntry In m_UserExpandeds
				BW.Write(CStr(Expanded.Key))
				Count += 1
			Next
			Dim EndPos As Long = MS.Position
			MS.Position = StreamPos
			BW.Write(Count)
			MS.Position = EndPos
		End If
		UserSettings.SetValue(Name, MS.ToArray())
		BW.Close()
		MS.Close()
	End Sub

	''' <summary>
	''' In SingleExpanded mode, collapsing passes an empty key, which clears the single expanded row
	''' or column. Otherwise the key list changes only when CollapseStyle is UserSetting and the key
	''' is non-empty, and the rows or columns collapsed counter is adjusted to match. Columns are
	''' recognised by reference equality with m_ColNodes.
	''' </summary>
	Private Sub UpdateUserExpandeds(ByVal Nodes As TGNodes, ByVal Key As String, ByVal Expand As Boolean)
		Key = If(Key, "")
		If m_BehaviourStyle = BehaviourStyleTypes.SingleExpanded Then
			If Not Expand Then Key = ""
			If Nodes Is m_ColNodes Then
				SetSingleExpandedCol(Key)
			Else
				SetSingleExpandedRow(Nodes, Key)
			End If
		Else
			If m_CollapseStyle <> CollapseStyleTypes.UserSetting OrElse Key = "" Then Return
			If Nodes Is m_ColNodes Then
				If Expand Then
					' Hashtable.Add throws if this key is already recorded as expanded.
					m_UserExpandeds.Add(Key, Key)
					m_ColsCollapsedCount -= 1
				Else
					' The collapsed counter rises even when the key was not in the table.
					If m_UserExpandeds.ContainsKey(Key) Then m_UserExpandeds.Remove(Key)
					m_ColsCollapsedCount += 1
				End If
			Else
				If Expand Then
					m_UserExpandeds.Add(Key, Key)
					m_RowsCollapsedCount -= 1
				Else
					If m_UserExpandeds.ContainsKey(Key) Then m_UserExpandeds.Remove(Key)
					m_RowsCollapsedCount += 1
				End If
			End If
		End If
	End Sub

	''' <summary>
	''' Runs only for OLAP grids with a GUID, loading each header list in order: pool, measures, row
	''' groups, column groups.
	''' </summary>
	Private Sub LoadUserOLAPFilterColumns()
		If m_Style <> StyleTypes.OLAP Then Return
		If GUID = "" Then Return
		UpdateUserOLAPFiterColumns(m_PoolHeaders, True)
		UpdateUserOLAPFiterColumns(m_MeasuresHeaders, True)
		UpdateUserOLAPFiterColumns(m_RowGCHeaders, True)
		UpdateUserOLAPFiterColumns(m_ColGCHeaders, True)
	End Sub

	''' <summary>
	''' Mirrors LoadUserOLAPFilterColumns with the same style and GUID guards and the same list
	''' order, but saves.
	''' </summary>
	Private Sub SaveUserOLAPFilterColumns()
		If m_Style <> StyleTypes.OLAP Then Return
		If GUID = "" Then Return
		UpdateUserOLAPFiterColumns(m_PoolHeaders, False)
		UpdateUserOLAPFiterColumns(m_MeasuresHeaders, False)
		UpdateUserOLAPFiterColumns(m_RowGCHeaders, False)
		UpdateUserOLAPFiterColumns(m_ColGCHeaders, False)
	End Sub

	''' <summary>
	''' Load selects the direction. Headers without a columns filter are skipped, and each filter
	''' reads or writes UserSettings itself.
	''' </summary>
	Private Sub UpdateUserOLAPFiterColumns(ByVal Headers As TGHeaders, ByVal Load As Boolean)
		For I As Integer = 0 To Headers.Count - 1
			Dim H As TGHeaders.TGHeader = Headers(I)
			If H.m_ColumnsFilter Is Nothing Then Continue For
			If Load Then
				H.m_ColumnsFilter.LoadUserSettings(UserSettings)
			Else
				H.m_ColumnsFilter.SaveUserSettings(UserSettings)
			End If
		Next
	End Sub

	''' <summary>
	''' The widths blob holds an Int32 count followed by pairs of a key string and an Int32 width.
	''' The row-group width and the autosize mode are read only when their keys exist, so missing
	''' keys keep the current values.
	''' </summary>
	Private Sub LoadUserOLAPAutosizeColumns()
		If UserSettings.KeyExists(GUID & "AutosizeOLAPColumnWidths") Then
			Dim MS As New IO.MemoryStream(UserSettings.GetBytes(GUID & "AutosizeOLAPColumnWidths"))
			Dim BR As New IO.BinaryReader(MS)
			Dim i As Integer = BR.ReadInt32()
			For n As Integer = 0 To i - 1
				m_ColNodesWidths.Add(BR.ReadString(), BR.ReadInt32())
			Next
			BR.Close()
			MS.Close()
		End If
		If UserSettings.KeyExists(GUID & "AutosizeOLAPRowGCWidth") Then m_OLAPRowGCWidth = UserSettings.GetInteger(GUID & "AutosizeOLAPRowGCWidth")
		If UserSettings.KeyExists(GUID & "AutosizeOLAPKey") Then
			m_SelectedOLAPColumnWidth = CType(UserSettings.GetInteger(GUID & "AutosizeOLAPKey"), AutosizeOLAPColumns)
		End If
	End Sub

	''' <summary>
	''' Writes the same layout that LoadUserOLAPAutosizeColumns reads, then stores the row-group
	''' width and the autosize mode as plain integers.
	''' </summary>
	Private Sub SaveUserOLAPAutosizeColumns()
		Dim MS As New IO.MemoryStream()
		Dim BW As New IO.BinaryWriter(MS)
		Try
			BW.Write(m_ColNodesWidths.Count)
			For Each itm As Object In m_ColNodesWidths.Keys
				BW.Write(CStr(itm))
				BW.Write(CInt(m_ColNodesWidths(itm)))
			Next
			UserSettings.SetValue(GUID & "AutosizeOLAPColumnWidths", MS.ToArray())
		Finally
			BW.Close()
			MS.Close()
		End Try
		UserSettings.SetValue(GUID & "AutosizeOLAPRowGCWidth", m_OLAPRowGCWidth)
		UserSettings.SetValue(GUID & "AutosizeOLAPKey", CInt(m_SelectedOLAPColumnWidth))
	End Sub

	''' <summary>
	''' Records only the column nodes whose size differs from the default, keyed by node key with
	''' Nothing mapped to "". For example, with a default of 80 and sizes 80 and 120, only the 120
	''' entry is kept.
	''' </summary>
	Private Sub UpdateOLAPColumnWidths()
		m_ColNodesWidths.Clear()
		For I As Integer = 0 To m_ColNodes.Count - 1
			Dim size As Integer = m_ColNodes(I).Size
			If size <> m_ColNodes.DefaultSize Then
				Dim itm As String = If(m_ColNodes(I).Key, "")
				m_ColNodesWidths.Add(itm, size)
			End If
		Next
	End Sub

	Protected Overrides ReadOnly Property CanReceiveFocus() As Boolean
		Get
			' Only Read and ReadWrite return True; any other level reaches the end of Get and
			' returns the default False.
			Select Case Protection
				Case RoleProtector.ProtectionLevel.Read : Return True
				Case RoleProtector.ProtectionLevel.ReadWrite : Return True
			End Select
		End Get
	End Property

	Protected Overrides Sub OnGotFocus()
		InvalidateDisplay()
	End Sub
	Protected Overrides Sub OnLostFocus()
		InvalidateDisplay()
	End Sub
	Protected Overrides Sub OnEnter(ByRef cancel As Boolean)
		' No redirect happens while focus is being suppressed, after a mouse click, with Alt held,
		' or while the container is editing; otherwise cancel reports whether the search box took
		' focus.
		If m_IgnoreSetLocalSearchFocus OrElse MouseDownClicked OrElse BW2Form.AltPressed OrElse Container.InEditMode Then Exit Sub
		cancel = SetFocusToLocalSearch()
	End Sub

	''' <summary>
	''' The filter bar is tried first. The standard toolbar is used only when the filter bar is
	''' absent, hidden or lacks SearchText. If SearchText exists but is disabled, the function ends
	''' returning False without trying the other bar. Text from a BrowseLayoutItem is copied in only
	''' when non-empty.
	''' </summary>
	Public Function SetFocusToLocalSearch() As Boolean
		If m_IgnoreSetLocalSearchFocus Then Return False
		Dim Search As String = ""
		If TypeOf Container.BusinessItem Is BrowseLayoutItem Then Search = CType(Container.BusinessItem, BrowseLayoutItem).TextToFind
		If m_TB_FilterBar IsNot Nothing AndAlso m_TB_FilterBar.Visible AndAlso m_TB_FilterBar.Exists("SearchText") Then
			Dim MI As MenuItem = m_TB_FilterBar.Item("SearchText")
			If MI.Enabled Then
				If Search <> "" Then DirectCast(MI, InputMenuItem).Text = Search
				CType(m_TB_FilterBar.Cell(0).GetItemByKey(MI.Key), InputBody).SetFocus()
				Return True
			End If
		ElseIf m_TB_Standard IsNot Nothing AndAlso m_TB_Standard.Visible AndAlso m_TB_Standard.Exists("SearchText") Then
			Dim MI As MenuItem = m_TB_Standard("SearchText")
			If MI.Enabled Then
				If Search <> "" Then DirectCast(MI, InputMenuItem).Text = Search
				CType(m_TB_Standard.Cell(0).GetItemByKey(MI.Key), InputBody).SetFocus()
				Return True
			End If
		End If
	End Function

	Private Sub MovingHierarchicalRow(ByVal X As Integer, ByVal ToPosition As Point)
		If m_MoveRowPos.Equals(ToPosition) Then Exit Sub
		' Hit-tests at the vertical middle of the dragged row; for a row height of 20 at Y 100,
		' the probe is Y 110.
		Dim Pos As New Point(X, CInt(ToPosition.Y + (m_RowMouseDownHierarchal.m_Rect.Height / 2)))
		Dim HeaderAtPos As TGHeaders.TGHeader
		' The current destination is reused while it still contains the probe; otherwise the
		' visible rows are scanned, skipping the row being dragged. HeaderAtPos stays Nothing when
		' no row is hit.
		If m_MoveRowDest Is Nothing OrElse Not m_MoveRowDest.m_Rect.Contains(Pos) Then
			For I As Integer = 0 To m_VisibleRowsHeaders.Count - 1
				If m_RowMouseDownHierarchal IsNot m_VisibleRowsHeaders(I) AndAlso m_VisibleRowsHeaders(I).m_Rect.Contains(Pos) Then
					HeaderAtPos = m_VisibleRowsHeaders(I)
					Exit For
				End If
			Next
		Else
			HeaderAtPos = m_MoveRowDest
		End If
		If m_MoveRowDest IsNot HeaderAtPos Then
			RaiseDragLeaveAndEnter(m_MoveRowDest, HeaderAtPos, m_RowMouseDownHierarchal)
		End If
		Dim G As Graphics = Container.CreateGraphics()
		Dim Reg As Region
		Try
			Dim DataR As Rectangle = m_DataRect
			' Clipping excludes the visible scrollbars so the ghost is not drawn over them.
			If m_ScrollV.Visible Then DataR.Width -= m_ScrollV.Size.Width - 1
			If m_ScrollH.Visible Then DataR.Height -= m_ScrollH.Size.Height - 1
			' Grid coordinates are shifted into container coordinates by Position plus
			' PageRowsAreaHeight, the same shift used for each drawn point.
			DataR.Offset(New Point(Position.X, Position.Y + Container.PageRowsAreaHeight))
			Reg = New Region(DataR)
			G.Clip = Reg
			Dim Rect As New Rectangle(m_MoveRowPos.X, m_MoveRowPos.Y, m_MoveRowRect.Width, m_MoveRowRect.Height)
			Dim Pt As Point = m_MoveRowPos
			Pt.Offset(Position.X, Position.Y + Container.PageRowsAreaHeight)
			' Copies the backing bitmap over the old ghost position, which erases it.
			G.DrawImage(GetBitmap(), Pt.X, Pt.Y, Rect, GraphicsUnit.Pixel)
			' The old destination's highlight is restored only when the destination changes.
			If m_MoveRowDest IsNot Nothing AndAlso m_MoveRowDest IsNot HeaderAtPos Then
				Pt = m_MoveRowDest.m_Rect.Location
				Pt.Offset(Position.X, Position.Y + Container.PageRowsAreaHeight)
				Rect = m_MoveRowDest.m_Rect
				G.DrawImage(GetBitmap(), Pt.X, Pt.Y, Rect, GraphicsUnit.Pixel)
			End If

			' The new destination and position are stored before DrawMoveRowHierarchal, which
			' draws from them.
			m_MoveRowDest = HeaderAtPos
			m_MoveRowPos = New Point(ToPosition.X, ToPosition.Y)
			DrawMoveRowHierarchal(G, False)
		Finally
			G.Dispose()
			Reg.Dispose()
		End Try
	End Sub

	''' <summary>
	''' Redraws at the current position without hit-testing. It raises leave and enter with the same
	''' header and always restores the destination area before drawing the ghost again.
	''' </summary>
	Private Sub MovingHierarchicalRow()
		RaiseDragLeaveAndEnter(m_MoveRowDest, m_MoveRowDest, m_RowMouseDownHierarchal)
		Dim G As Graphics = Container.CreateGraphics()
		Dim Reg As Region
		Try
			Dim DataR As Rectangle = m_DataRect
			If m_ScrollV.Visible Then DataR.Width -= m_ScrollV.Size.Width - 1
			If m_ScrollH.Visible Then DataR.Height -= m_ScrollH.Size.Height - 1
			DataR.Offset(New Point(Position.X, Position.Y + Container.PageRowsAreaHeight))
			Reg = New Region(DataR)
			G.Clip = Reg
			Dim Rect As New Rectangle(m_MoveRowPos.X, m_MoveRowPos.Y, m_MoveRowRect.Width, m_MoveRowRect.Height)
			Dim Pt As Point = m_MoveRowPos
			Pt.Offset(Position.X, Position.Y + Container.PageRowsAreaHeight)
			G.DrawImage(GetBitmap(), Pt.X, Pt.Y, Rect, GraphicsUnit.Pixel)
			If m_MoveRowDest IsNot Nothing Then
				Pt = m_MoveRowDest.m_Rect.Location
				Pt.Offset(Position.X, Position.Y + Container.PageRowsAreaHeight)
				Rect = m_MoveRowDest.m_Rect
				G.DrawImage(GetBitmap(), Pt.X, Pt.Y, Rect, GraphicsUnit.Pixel)
			End If
			DrawMoveRowHierarchal(G, False)

		Finally
			G.Dispose()
			Reg.Dispose()
		End Try
	End Sub

	Private Sub StartMovingHierarchicalRow()
		' Nothing starts when LockBusinessItem returns True; editing and links are switched off
		' for the drag.
		If LockBusinessItem() Then Return
		m_EditEnabled = False
		m_LinkEnabled = False
		m_OpenLink = False
		Dim BOID As Long = 0
		Dim ID As Long = 0
		Dim H As TGHeaders.TGHeader = m_RowMouseDownHierarchal
		' BOID and ID stay 0 unless the node's data link is a valid table row and the column
		' exists.
		If H.m_Node.DataLink >= 0 AndAlso H.m_Node.DataLink < m_Table.RowCount Then
			If m_Table.Columns(m_BOIDColumn) Then BOID = CLng(m_Table.GetValue(H.m_Node.DataLink, m_BOIDColumn))
			If m_Table.Columns(m_IDColumn) Then ID = CLng(m_Table.GetValue(H.m_Node.DataLink, m_IDColumn))
		End If
		H = Nothing
		Dim QueryInfo As New QueryDragStart()
		QueryInfo.DragSource_ID = ID
		QueryInfo.DragSource_BOID = BOID
		QueryInfo.ControlPressed = BW2Form.ControlPressed
		Container.RaiseControlEvent(Me, QueryInfo)

		' The drag proceeds when no handler marked the query handled, or when the handler allowed
		' it.
		If Not QueryInfo.Handled OrElse QueryInfo.DragAllowed Then
			StopEdit(True)
			m_MoveRowHierarchal = True
			m_MoveRowBlend = New System.Drawing.Drawing2D.ColorBlend()
			m_MoveRowBlend.Colors = New Color() {Color.Transparent, Color.Black, Color.Transparent}
			' The dark middle stop sits at the grab point's fraction of the row width: an offset
			' of 50 on a width of 200 gives 0.25.
			m_MoveRowBlend.Positions = New Single() {0, m_MoveOffset.X / m_RowMouseDownHierarchal.m_Rect.Width, 1}
			m_MoveRowDest = Nothing
			m_MoveRowRect = m_RowMouseDownHierarchal.m_Rect
			m_MoveRowCount = 1

			InvalidateDisplay()
			UpdateDisplay()
		End If
	End Sub
	''' <summary>
	''' Ends a row drag by clearing the source row and the flag, then repaints.
	''' </summary>
	Private Sub DiscardMovingHierarchicalRow()
		Cursor = Cursors.Arrow
		m_RowMouseDownHierarchal = Nothing
		m_MoveRowHierarchal = False
		InvalidateDisplay()
		UpdateDisplay()
	End Sub


	Private Sub m_MoveBox_Paint(ByVal sender As Object, ByVal e As Windows.Forms.PaintEventArgs) Handles m_MoveBox.Paint
		Try
			' Any exception while drawing the captured header is ignored.
			e.Graphics.DrawImage(m_MovePic, 0, 0)
		Catch
		End Try
	End Sub

	Private Sub StartMoving(ByVal Mhs As MoveHeaderStruct, ByVal x As Integer, ByVal y As Integer)
		' Nothing happens without a header or a source.
		If Mhs.Header Is Nothing OrElse Mhs.Source = HeaderSources.None Then Exit Sub
		m_MoveBox = New PictureBox
		m_Moving = True
		m_MoveHeader = Mhs
		Dim rectHeader As Rectangle = Mhs.Header.m_Rect
		' The captured rectangle is clipped to the header area for Columns and ColGC and then to
		' the bitmap bounds, so Clone reads only pixels inside the bitmap.
		If Mhs.Source = HeaderSources.Columns Then rectHeader.Intersect(m_HeadersRect)
		If Mhs.Source = HeaderSources.ColGC Then rectHeader.Intersect(m_ColGCRect)
		rectHeader.Intersect(New Rectangle(New Point(0, 0), GetBitmap().Size))
		' The grab offset is relative to the clipped rectangle: x 130 with left 100 gives 30.
		m_MoveOffset = New Point(x - rectHeader.Left, y - rectHeader.Top)
		m_MovePic = GetBitmap().Clone(rectHeader, Imaging.PixelFormat.Undefined)
		rectHeader.Offset(Position.X, Position.Y + Container.PageRowsAreaHeight)
		m_MoveBox.Location = rectHeader.Location
		m_MoveBox.Size = rectHeader.Size
		m_MoveBox.BackColor = Color.Red
		Container.AddBox(m_MoveBox)
		m_InsertBefore = False
		m_DestHeader = Nothing
	End Sub

	''' <summary>
	''' Removes the box, then moves the header only when there is a destination that is a different
	''' header. It is removed from its source list and placed in the target list, before or after
	''' the target, or appended when the target header is Nothing.
	''' </summary>
	Private Sub StopMoving()
		m_Moving = False
		If m_AutoScrolling.Enabled Then m_AutoScrolling.Enabled = False
		Container.RemoveBox(m_MoveBox)
		m_MoveBox.Dispose()
		m_MoveBox = Nothing
		m_MovePic.Dispose()
		m_MovePic = Nothing
		Dim i As Integer = m_RowGCHeaders.Count
		Dim NeedX As Boolean = False
		' A drop with no destination only repaints.
		If m_DestHeader.Source <> HeaderSources.None Then
			If m_MoveHeader.Header IsNot m_DestHeader.Header Then
				Dim MoveHeader As TGHeaders.TGHeader = m_MoveHeader.Header
				Select Case m_MoveHeader.Source
					Case HeaderSources.Pool
						m_PoolHeaders.Remove(MoveHeader)
					Case HeaderSources.RowGC
						m_RowGCHeaders.Remove(MoveHeader)
						NeedX = True
					Case HeaderSources.ColGC
						m_ColGCHeaders.Remove(MoveHeader)
						NeedX = True
					Case HeaderSources.Measures
						m_MeasuresHeaders.Remove(MoveHeader)
						NeedX = True
					Case HeaderSources.Columns
						m_ColumnHeaders.Remove(MoveHeader)
				End Select
				If m_DestHeader.Header IsNot MoveHeader Then
					Select Case m_DestHeader.Source
						Case HeaderSources.Pool
							MoveHeader.m_SortIndex = 0
							MoveHeader.m_SortDesc = False
							MoveHeader.SetWidth(TGHeaders.TGHeader.m_DefaultWidth)
							If m_DestHeader.Header Is Nothing Then m_PoolHeaders.Add(MoveHeader) Else If m_InsertBefore Then m_PoolHeaders.InsertBefore(m_DestHeader.Header, MoveHeader) Else m_PoolHeaders.InsertAfter(m_DestHeader.Header, MoveHeader)
						Case HeaderSources.RowGC
							MoveHeader.m_SortIndex = 0
							MoveHeader.m_SortDesc = False
							If m_Style = StyleTypes.OLAP Then MoveHeader.SetWidth(m_OLAPRowGCWidth) Else MoveHeader.SetWidth(TGHeaders.TGHeader.m_DefaultWidth)
							If m_DestHeader.Header Is Nothing Then
								m_RowGCHeaders.Add(MoveHeader)
							ElseIf m_InsertBefore Then
								m_RowGCHeaders.InsertBefore(m_DestHeader.Header, MoveHeader)
							Else
								m_RowGCHeaders.InsertAfter(m_DestHeader.Header, MoveHeader)
							End If
							NeedX = True
						Case HeaderSources.ColGC
							MoveHeader.m_SortIndex = 0
							MoveHeader.m_SortDesc = False
							MoveHeader.SetWidth(TGHeaders.TGHeader.m_DefaultWidth)
							If m_DestHeader.Header Is Nothing Then
								m_ColGCHeaders.Add(MoveHeader)
							ElseIf m_InsertBefore Then
								m_ColGCHeaders.InsertBefore(m_DestHeader.Header, MoveHeader)
							Else
								m_ColGCHeaders.InsertAfter(m_DestHeader.Header, MoveHeader)
							End If
							NeedX = True
						Case HeaderSources.Measures
							MoveHeader.m_SortIndex = 0
							MoveHeader.m_SortDesc = False
							MoveHeader.SetWidth(m_OLAPRowGCWidth)
							' The measures list holds one header; an existing measure is moved
							' back to the pool with the default width.
							If m_MeasuresHeaders.Count <= 0 Then
								m_MeasuresHeaders.Add(MoveHeader)
							Else
								Dim H As TGHeaders.TGHeader = m_MeasuresHeaders(0)
								H.SetWidth(TGHeaders.TGHeader.m_DefaultWidth)
								m_PoolHeaders.Add(H)
								m_MeasuresHeaders.Remove(H)
								m_MeasuresHeaders.Add(MoveHeader)
							End If
							NeedX = True
						Case HeaderSources.Columns
							If m_DestHeader.Header Is Nothing Then
								m_ColumnHeaders.Add(MoveHeader)
							ElseIf m_InsertBefore Then
								m_ColumnHeaders.InsertBefore(m_DestHeader.Header, MoveHeader)
							Else
								m_ColumnHeaders.InsertAfter(m_DestHeader.Header, MoveHeader)
							End If
					End Select
				End If
				Try
					m_AutosizeToDefault = True
					' NeedX is set when the source or target is a row group, column group or
					' measures list; in OLAP style this reloads the data instead of rebuilding the
					' nodes.
					If NeedX AndAlso m_Style = StyleTypes.OLAP Then
						RefreshData()
					Else
						' The current IDs are captured before SetNodes so the same row can be
						' selected again after the rebuild.
						Dim CurrentIDs As CurrentIDs = GetCurrentIDs()
						If HasTableFilters() Then
							m_FilterLocal_Changed = False
							ApplyTableFilters()
						End If
						SetNodes(True)
						SelectCurrentRow(CurrentIDs)
						OnResize(Position, Size)
						If Not SelectionVisible() Then ScrollToSelection()
					End If
				Finally
					' m_AutosizeToDefault is True only while the refresh runs, even if it throws.
					m_AutosizeToDefault = False
				End Try
			End If
		End If
		InvalidateDisplay()
		UpdateDisplay()
	End Sub

	Private Sub MovingHeaders(ByVal X As Integer, ByVal Y As Integer)
		' The probe is the box centre: X 200, offset 30 and width 80 give 210.
		Dim PosX As Integer = X - m_MoveOffset.X + CInt(Int(m_MoveBox.Size.Width / 2))
		Dim PosY As Integer = Y - m_MoveOffset.Y + CInt(Int(m_MoveBox.Size.Height / 2))
		Dim NewDest As MoveHeaderStruct = GetHeaderStructAtCoord(PosX, PosY)
		Dim XColumSet As Boolean = False
		' In OLAP style, dropping on the column or row area means appending after the last
		' column-group or row-group header. There is no destination if that list is empty, and
		' m_InsertBefore is left as it was.
		If m_Style = StyleTypes.OLAP Then 'Allways Insert after...
			Select Case NewDest.Source
				Case HeaderSources.Columns
					XColumSet = True
					If m_ColGCHeaders Is Nothing OrElse m_ColGCHeaders.Count <= 0 Then
						NewDest = Nothing
					Else
						NewDest = New MoveHeaderStruct(HeaderSources.ColGC, m_ColGCHeaders(m_ColGCHeaders.Count - 1))
					End If
				Case HeaderSources.Rows
					XColumSet = True
					If m_RowGCHeaders Is Nothing OrElse m_RowGCHeaders.Count <= 0 Then
						NewDest = Nothing
					Else
						NewDest = New MoveHeaderStruct(HeaderSources.RowGC, m_RowGCHeaders(m_RowGCHeaders.Count - 1))
					End If
			End Select
		End If
		Dim LastInsertBefore As Boolean = m_InsertBefore
		If Not XColumSet Then
			If NewDest.Header IsNot Nothing Then
				' Insert before when the probe is left of the target's horizontal centre.
				If PosX < CInt(NewDest.Header.m_Rect.Left + Int(NewDest.Header.m_Rect.Width / 2)) Then
					m_InsertBefore = True
				Else
					m_InsertBefore = False
				End If
			Else
				m_InsertBefore = False
			End If
		End If
		' The box follows the mouse in container coordinates, keeping the grab offset.
		m_MoveBox.Location = New Point(X - m_MoveOffset.X + Position.X, Y - m_MoveOffset.Y + Position.Y + Container.PageRowsAreaHeight)
		' Repaints only when the destination or the insertion side changes.
		If NewDest.Source <> m_DestHeader.Source OrElse NewDest.Header IsNot m_DestHeader.Header OrElse LastInsertBefore <> m_InsertBefore Then
			m_DestHeader = NewDest
			Paint()
		End If
	End Sub

End Class
End Namespace
