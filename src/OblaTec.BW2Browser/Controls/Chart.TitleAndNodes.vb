' Supplies the chart's filter hooks, its title settings and a keyed tree used for grouped chart
' data, plus two event argument classes. The filter members gather the distinct column names of
' every series and rebuild the toolbar and data on refresh. Title keeps a caption looked up by key
' and rebuilds its Font on SetFont. Nodes stores its tree in a flat array of Node structures, with
' node 0 as the root keyed "" and children referenced by index, so every removal compacts the
' array and renumbers all indices. Sorting walks the tree and orders each node's children with
' Nodes itself as the comparer, using per-level data types and directions.
Imports System.Drawing.Drawing2D
Imports OblaTec.BW2Browser.Forms
Imports System.Drawing.Printing
Imports OblaTec.BW2Global
Imports OblaTec.v5x.Browser.Engine.Common.Logger
Imports OblaTec.v5x.DAO
Imports OblaTec.v5x.DAO.SQL
Imports OblaTec.BW2Browser.Engine
Imports System.Web

Namespace Controls
Partial Public Class Chart
	Inherits Forms.Control
	Implements Forms.IFilterableControl

#Region "Filters"
	Public ReadOnly Property Filters As OblaTec.BW2Browser.Forms.Filters Implements OblaTec.BW2Browser.Forms.IFilterableControl.Filters
		Get
			Return m_DatabaseFilters
		End Get
	End Property
	''' <summary>
	''' Adds each column name to Names once and each entry of its comma-separated m_RelatedColumns
	''' to Related. A column whose own name is already in Related is skipped entirely, so order
	''' matters: if A lists B and comes first, B never reaches Names; if B comes first, both are
	''' kept.
	''' </summary>
	Public Sub GetPropertyNamesInner(Cols As ChartSeries.Serie.Columns, Names As Hashtable, Related As Hashtable)
		For i As Integer = 0 To Cols.Count - 1
			Dim sds As ChartSeries.Serie.Columns.Column = Cols.Item(i)
			If Not Related.ContainsKey(sds.m_Name) Then
				If sds.m_RelatedColumns <> "" Then
					' Split does not trim, so "B, C" yields "B" and " C" as separate keys.
					For Each RelatedColumn As String In Split(sds.m_RelatedColumns, ",")
						If Not Related.ContainsKey(RelatedColumn) Then
							Related.Add(RelatedColumn, RelatedColumn)
						End If
					Next RelatedColumn
				End If
				If Not Names.ContainsKey(sds.m_Name) Then
					Names.Add(sds.m_Name, sds.m_Name)
				End If
			End If
		Next i
	End Sub
	''' <summary>
	''' One pair of tables serves category, value and data columns of every series, so a relation
	''' found earlier also hides columns met later. The result is prefixed with a semicolon.
	''' </summary>
	Public Function GetPropertyNames() As String Implements OblaTec.BW2Browser.Forms.IFilterableControl.GetPropertyNames
		Dim Names As New Hashtable
		Dim Related As New Hashtable
		For i As Integer = 0 To Series.Count - 1
			Dim Serie As ChartSeries.Serie = Series.Item(i)
			GetPropertyNamesInner(Serie.ColumnsCategoryAxis, Names, Related)
			GetPropertyNamesInner(Serie.ColumnsValueAxis, Names, Related)
			GetPropertyNamesInner(Serie.ColumnsData, Names, Related)
		Next i

		Return ";" & Forms.Filters.GetNamesAsString(Names, "", ";")
	End Function
	''' <summary>
	''' User filters are saved even while a layout is being restored; only the toolbar rebuild and
	''' the optional data reload wait until m_RestoringLayout is False.
	''' </summary>
	Public Sub RefreshControl(WithRefreshData As Boolean) Implements OblaTec.BW2Browser.Forms.IFilterableControl.RefreshControl
		SaveUserDBFilters()
		If Not m_RestoringLayout Then
			ConfigureTB()
			If WithRefreshData Then
				RefreshData()
			End If
		End If
	End Sub
	Public ReadOnly Property FilterToolbar As ToolBar Implements Forms.IFilterableControl.FilterToolbar
		Get
		End Get
	End Property
	Public ReadOnly Property SQLAdditionalRestrictions As System.Collections.Generic.IDictionary(Of String, String)
		Get
			Return m_SQLAdditionalRestrictionsHT
		End Get
	End Property
#End Region ' Filters

	''' <summary>
	''' Holds the drawing regions and paths of chart data, either one region or arrays of them,
	''' together with value and name labels.
	''' </summary>
	Structure RegionInfo
		Friend m_DataMultipleRegions() As Region
		Friend m_DataMultiplePath() As GraphicsPath
		Friend m_DataRegion As Region
		Friend m_Values() As String
		Friend m_XNames() As String
		Friend m_XName As String
		Friend m_DatarowName As String
		Friend m_DataRowNames() As String
		''' <summary>
		''' Disposes each non-Nothing Region and GraphicsPath and drops the arrays, leaving m_XName
		''' and m_DatarowName as they are. Being a structure, only the variable this is called on
		''' has its fields cleared.
		''' </summary>
		Friend Sub Dispose()
			If m_DataMultipleRegions IsNot Nothing Then
				For Each r As Region In m_DataMultipleRegions
					If r IsNot Nothing Then
						r.Dispose()
						r = Nothing
					End If
				Next r
				m_DataMultipleRegions = Nothing
			End If
			If m_DataMultiplePath IsNot Nothing Then
				For Each p As GraphicsPath In m_DataMultiplePath
					If p IsNot Nothing Then
						p.Dispose()
						p = Nothing
					End If
				Next p
				m_DataMultiplePath = Nothing
			End If
			If m_DataRegion IsNot Nothing Then
				m_DataRegion.Dispose()
				m_DataRegion = Nothing
			End If
			m_Values = Nothing
			m_XNames = Nothing
			m_DataRowNames = Nothing
		End Sub
	End Structure

	''' <summary>
	''' Font stays Nothing until one of the SetFont overloads builds it.
	''' </summary>
	Friend Class Title
		Implements IDisposable

		Private m_Chart As Chart
		Friend m_Pos As Point
		Friend m_Size As Size
		Private m_CaptionKey As String = ""
		Private m_Caption As String = ""
		Private m_Font As Font
		Private m_FontSize As Integer = 10
		Friend m_FontStyle As FontStyle = FontStyle.Regular
		Private m_FontName As String = "Arial"
		Friend m_Brush As System.Drawing.Brushes
		Public Sub New(Chart As Chart)
			m_Chart = Chart
		End Sub
		Friend Sub Dispose()
			If m_Font IsNot Nothing Then
				m_Font.Dispose()
				m_Font = Nothing
			End If
			m_Brush = Nothing
		End Sub
		Private Sub IDisposable_Dispose() Implements IDisposable.Dispose
			Me.Dispose()
		End Sub
		Friend ReadOnly Property Font As Font
			Get
				Return m_Font
			End Get
		End Property
		''' <summary>
		''' Values below 10 are raised to 10, so setting 8 stores 10. The Font object changes only
		''' at the next SetFont.
		''' </summary>
		Friend Property FontSize As Integer
			Get
				Return m_FontSize
			End Get
			Set(value As Integer)
				If Not (m_FontSize = value) Then
					m_FontSize = value
					If m_FontSize < 10 Then m_FontSize = 10
				End If
			End Set
		End Property
		''' <summary>
		''' An empty or Nothing name falls back to Arial, since VB string comparison treats Nothing
		''' as equal to an empty string.
		''' </summary>
		Friend Property FontName() As String
			Get
				Return If(m_FontName, "")
			End Get
			Set(value As String)
				If Not (m_FontName = value) Then
					m_FontName = value
					If m_FontName = "" Then
						m_FontName = "Arial"
					End If
				End If
			End Set
		End Property
		Public ReadOnly Property Caption() As String
			Get
				Return m_Caption
			End Get
		End Property
		Public ReadOnly Property CaptionKey() As String
			Get
				Return m_CaptionKey
			End Get
		End Property
		''' <summary>
		''' Looks up the caption only when the key changes, so repeating a key keeps the earlier
		''' caption. The initial key is empty, so an empty key never triggers a lookup.
		''' </summary>
		Public Sub SetCaption(Key As String)
			If Not (m_CaptionKey = Key) Then
				m_CaptionKey = Key
				m_Caption = m_Chart.Container.BusinessItem.GetCaptionByKey(Key)
			End If
		End Sub
		Public Sub SetFont(Name As String, Size As Integer, Style As FontStyle)
			SetFont(Name, Size, Style, True)
		End Sub
		''' <summary>
		''' Rebuilds the font from the stored name, size and style, for example after FontSize or
		''' FontName was set directly.
		''' </summary>
		Friend Sub SetFont(Refresh As Boolean)
			SetFont(m_FontName, m_FontSize, m_FontStyle, Refresh)
		End Sub
		''' <summary>
		''' Values pass through the FontSize and FontName setters, so SetFont("", 8, FontStyle.Bold)
		''' builds Arial 10 bold. The old font is disposed before the new one is created, and
		''' RefreshLocal runs only when Refresh is True.
		''' </summary>
		Friend Sub SetFont(Name As String, Size As Integer, Style As FontStyle, Refresh As Boolean)
			If Not (m_Font Is Nothing) Then
				m_Font.Dispose()
			End If
			FontSize = Size
			m_FontStyle = Style
			FontName = Name
			m_Font = New Font(m_FontName, m_FontSize, m_FontStyle)
			If Refresh Then
				m_Chart.RefreshLocal()
			End If
		End Sub
	End Class

	Partial Friend Class Nodes
		Implements System.Collections.IComparer

		''' <summary>
		''' Initial upper bound of a new node's children array and the step by which a full one
		''' grows.
		''' </summary>
		Private m_ChildrenOverhead As Integer = 10
		''' <summary>
		''' Step by which the node array grows when full.
		''' </summary>
		Private m_OverHead As Integer = 50

		''' <summary>
		''' Only the first m_NodeCount entries are live.
		''' </summary>
		Friend m_Nodes() As Node = New Node(0) {}
		Private m_NodeCount As Integer = 0
		''' <summary>
		''' Maps each node key to its index in m_Nodes; Remove keeps it in step with compaction.
		''' </summary>
		Private m_Keys As Hashtable
		''' <summary>
		''' Per-level sort direction and data type, indexed by level minus one, so entry 0 belongs
		''' to the root's children.
		''' </summary>
		Private m_LevelSortDescs(0) As Boolean
		Private m_LevelDataTypes(0) As DataTypeEnum
		Private m_MaxLevel As Integer = 0

		Friend Sub New()
			Me.Clear()
		End Sub

		''' <summary>
		''' Returns a fresh slot at the end, growing the array by m_OverHead when full; after Clear
		''' the upper bound is 0 with one node, so the first add grows it to 50. Other fields of the
		''' slot are taken as defaults, which Remove ensures by clearing vacated entries.
		''' </summary>
		Private Function AddNode() As Integer
			If m_Nodes.GetUpperBound(0) < m_NodeCount Then
				ReDim Preserve m_Nodes(m_Nodes.GetUpperBound(0) + m_OverHead)
			End If
			Dim Index As Integer = m_NodeCount
			With m_Nodes(Index)
				ReDim .m_Children(m_ChildrenOverhead)
				.m_Nodes = Me
				.m_Index = Index
			End With
			m_NodeCount += 1
			Return Index
		End Function

		''' <summary>
		''' Caption equals the key, and level 1 is set to ascending because Add stores the direction
		''' per level.
		''' </summary>
		Friend Sub AddToRoot(Key As String, Value As Object, FormattedValue As String, SortKey As Object, Optional SortDataType As DataTypeEnum = DataTypeEnum.tString)
			Add(0, Key, Value, FormattedValue, SortKey, Key, False, SortDataType)
		End Sub

		''' <summary>
		''' An unknown Parent key yields Nothing from the Hashtable, which CInt turns into 0, so the
		''' node goes under the root.
		''' </summary>
		Friend Sub Add(Parent As String, Key As String, Value As Object, FormattedValue As String, SortKey As Object, Caption As String, Optional SortDescending As Boolean = False, Optional SortDataType As DataTypeEnum = DataTypeEnum.tString)
			Add(CInt(m_Keys.Item(Parent)), Key, Value, FormattedValue, SortKey, Caption, SortDescending, SortDataType)
		End Sub
		''' <summary>
		''' Linking first sets .m_Level, which the per-level sort settings need; the last node added
		''' at a level therefore decides that level's sorting. Keys must be unique, as Hashtable.Add
		''' throws on a duplicate.
		''' </summary>
		Friend Sub Add(ParentIndex As Integer, Key As String, Value As Object, FormattedValue As String, SortKey As Object, Caption As String, Optional SortDescending As Boolean = False, Optional SortDataType As DataTypeEnum = DataTypeEnum.tString)
			Dim NodeIndex As Integer = AddNode()
			Me.AddToChildren(ParentIndex, NodeIndex)
			With m_Nodes(NodeIndex)
				.Key = Key
				.Caption = Caption
				.m_Value = Value
				.m_FormattedValue = FormattedValue
				.m_SortKey = SortKey
				Me.SortDataType(.m_Level) = SortDataType
				Me.SortSign(.m_Level) = SortDescending
			End With
			m_Keys.Add(Key, NodeIndex)
		End Sub
		Friend Sub Remove(Key As String)
			If Not m_Keys.ContainsKey(Key) Then Throw New Exception("unknown Key !")
			Me.Remove(CInt(m_Keys.Item(Key)))
		End Sub
		''' <summary>
		''' Detaches the subtree, then compacts: survivors shift down in order and NewIndex maps old
		''' to new indices. With root 0, A 1 (child A1 2) and B 3, removing 1 drops 1 and 2, B moves
		''' to 1, the root's children become {1} and "B" maps to 1. Index must not be the root, as
		''' Cut reads its parent.
		''' </summary>
		Friend Sub Remove(Index As Integer)
			Cut(Index)
			Dim OldCount As Integer = m_NodeCount
			Dim Removed(OldCount - 1) As Boolean
			MarkSubtree(Index, Removed)
			Dim NewIndex(OldCount - 1) As Integer
			m_NodeCount = 0
			For i As Integer = 0 To OldCount - 1
				' A key is moved or removed only when m_Keys points to this very index, so an
				' entry owned by another node is left alone.
				Dim KeyOwned As Boolean = m_Keys.ContainsKey(m_Nodes(i).Key) AndAlso CInt(m_Keys.Item(m_Nodes(i).Key)) = i
				If Removed(i) Then
					If KeyOwned Then m_Keys.Remove(m_Nodes(i).Key)
				Else
					If KeyOwned Then m_Keys.Item(m_Nodes(i).Key) = m_NodeCount
					NewIndex(i) = m_NodeCount
					m_Nodes(m_NodeCount) = m_Nodes(i)
					m_NodeCount += 1
				End If
			Next i
			' Resets vacated slots so AddNode later starts from zeroed fields.
			Array.Clear(m_Nodes, m_NodeCount, OldCount - m_NodeCount)
			' Entries of NewIndex for removed nodes are never read, since only removed nodes and
			' the cut parent referred to them.
			For i As Integer = 0 To m_NodeCount - 1
				With m_Nodes(i)
					.m_Index = i
					If .m_ParentIndex >= 0 Then .m_ParentIndex = NewIndex(.m_ParentIndex)
					For c As Integer = 0 To .m_ChildCount - 1
						.m_Children(c) = NewIndex(.m_Children(c))
					Next c
				End With
			Next i
			' The deepest level may have left with the subtree, so it is recomputed.
			SetMaxLevel()
		End Sub
		Private Sub MarkSubtree(Index As Integer, Removed() As Boolean)
			Removed(Index) = True
			For i As Integer = 0 To m_Nodes(Index).m_ChildCount - 1
				MarkSubtree(m_Nodes(Index).m_Children(i), Removed)
			Next i
		End Sub
		''' <summary>
		''' Removes Index from its parent's children and shifts later siblings down with their
		''' m_ParentChildIndex; for children {4, 7, 9}, cutting 7 leaves {4, 9} and 9 moves to
		''' position 1.
		''' </summary>
		Private Sub Cut(Index As Integer)
			Dim n As Node = m_Nodes(Index)
			Dim Parent As Node = m_Nodes(n.m_ParentIndex)
			Dim Children(Parent.m_Children.GetUpperBound(0)) As Integer
			If n.m_ParentChildIndex > 0 Then
				Array.Copy(Parent.m_Children, 0, Children, 0, n.m_ParentChildIndex)
			End If
			If n.m_ParentChildIndex < Parent.m_ChildCount - 1 Then
				Array.Copy(Parent.m_Children, n.m_ParentChildIndex + 1, Children, n.m_ParentChildIndex, Parent.m_Children.GetUpperBound(0) - n.m_ParentChildIndex)
			End If
			For i As Integer = n.m_ParentChildIndex To Parent.m_ChildCount - 2
				m_Nodes(Children(i)).m_ParentChildIndex = i
			Next i
			Parent.m_Children = Children
			Parent.m_ChildCount -= 1
			' Parent is a copy of the structure, so the new children and count take effect only
			' once written back.
			m_Nodes(n.m_ParentIndex) = Parent
		End Sub

		''' <summary>
		''' The copy has its own node array, children arrays, key table and level settings, so
		''' sorting or removing in one leaves the other unchanged; node values and sort keys are
		''' shared objects.
		''' </summary>
		Friend Function Clone() As Nodes
			Dim Result As New Chart.Nodes
			With Result
				.m_MaxLevel = m_MaxLevel
				.m_Keys = DirectCast(m_Keys.Clone(), Hashtable)
				' Array.Clone copies the Node structures shallowly, so each copy is then given its
				' own m_Children array and an m_Nodes reference to Result. The per-level sort
				' settings are copied too.
				.m_Nodes = DirectCast(m_Nodes.Clone(), Node())
				For i As Integer = 0 To m_NodeCount - 1
					.m_Nodes(i).m_Nodes = Result
					If .m_Nodes(i).m_Children IsNot Nothing Then .m_Nodes(i).m_Children = DirectCast(.m_Nodes(i).m_Children.Clone(), Integer())
				Next i
				.m_LevelSortDescs = DirectCast(m_LevelSortDescs.Clone(), Boolean())
				.m_LevelDataTypes = DirectCast(m_LevelDataTypes.Clone(), DataTypeEnum())
				.m_NodeCount = m_NodeCount
			End With
			Return Result
		End Function

		''' <summary>
		''' The per-level sort settings survive Clear.
		''' </summary>
		Friend Sub Clear()
			ReDim m_Nodes(0)
			ReDim m_Nodes(0).m_Children(0)
			m_Nodes(0).m_Nodes = Me
			m_Nodes(0).m_ParentIndex = -1
			m_NodeCount = 1
			m_Keys = New Hashtable
			m_Keys.Add("", 0)
			m_MaxLevel = 0
		End Sub

		''' <summary>
		''' Includes the root node.
		''' </summary>
		Friend ReadOnly Property Count As Integer
			Get
				Return m_NodeCount
			End Get
		End Property

		Friend ReadOnly Property KeyExists(Key As String) As Boolean
			Get
				Return m_Keys.ContainsKey(Key)
			End Get
		End Property

		Default Friend ReadOnly Property Item(Index As Integer) As Node
			Get
				Return m_Nodes(Index)
			End Get
		End Property

		''' <summary>
		''' An unknown key becomes index 0 through CInt(Nothing), so the root is returned.
		''' </summary>
		Default Friend ReadOnly Property Item(Key As String) As Node
			Get
				Return Item(CInt(m_Keys.Item(Key)))
			End Get
		End Property

		''' <summary>
		''' Counts childless nodes visited before the node with Key, following Node.GetNext from the
		''' root, giving its zero-based data position; -1 if no visited node has the key.
		''' </summary>
		Friend Function GetDataPosition(Key As String) As Integer
			Dim DataPositionCount As Integer = 0
			Dim NodeIndex As Integer = 0
			Do While NodeIndex >= 0
				With m_Nodes(NodeIndex)
					If .Key = Key Then
						Return DataPositionCount
					ElseIf .m_ChildCount <= 0 Then
						DataPositionCount += 1
					End If
					NodeIndex = .GetNext
				End With
			Loop
			Return -1
		End Function
		Friend Function GetDataNodeIndex(DataPosition As Integer) As Integer
			' Leaves are counted from the root; -1 when there are not that many leaves.
			Dim Found As Boolean = False
			Dim Result As Integer = GetDataNodeIndex(DataPosition, 0, 0, Found)
			Return If(Found, Result, -1)
		End Function
		''' <summary>
		''' Returns the running leaf count while Found is False. When a leaf child pushes the count
		''' past DataPosition, its parent sets Found and returns that child's index, which callers
		''' pass up in the same return value. With children A {a1, a2} and B {b1} and position 2, A
		''' returns 2, then b1 makes 3, so b1 is returned.
		''' </summary>
		Friend Function GetDataNodeIndex(DataPosition As Integer, NodeIndex As Integer, DataPositionCount As Integer, ByRef Found As Boolean) As Integer
			With m_Nodes(NodeIndex)
				If .m_ChildCount > 0 Then
					For i As Integer = 0 To .m_ChildCount - 1
						DataPositionCount = GetDataNodeIndex(DataPosition, .m_Children(i), DataPositionCount, Found)
						If Found Then Return DataPositionCount
						If DataPositionCount > DataPosition Then
							Found = True
							Return .m_Children(i)
						End If
					Next i
					Return DataPositionCount
				Else
					DataPositionCount += 1
					Return DataPositionCount
				End If
			End With
		End Function
		''' <summary>
		''' Counts leaves under FromNodeIndex; a leaf start counts itself as 1.
		''' </summary>
		Private Function GetDataNodesCount(FromNodeIndex As Integer, DataPositionCount As Integer) As Integer
			With m_Nodes(FromNodeIndex)
				If .m_ChildCount > 0 Then
					For i As Integer = 0 To .m_ChildCount - 1
						DataPositionCount = GetDataNodesCount(.m_Children(i), DataPositionCount)
					Next i
					Return DataPositionCount
				Else
					DataPositionCount += 1
					Return DataPositionCount
				End If
			End With
		End Function
		''' <summary>
		''' With at most one level every non-root node is a leaf, so the count is m_NodeCount - 1
		''' whatever FromNodeIndex is, and 0 for an empty tree.
		''' </summary>
		Friend ReadOnly Property DataNodesCount(FromNodeIndex As Integer) As Integer
			Get
				If m_MaxLevel > 1 Then
					Return GetDataNodesCount(FromNodeIndex, 0)
				Else
					Return m_NodeCount - 1
				End If
			End Get
		End Property

		''' <summary>
		''' Appends the children of each visited node on level Level - 1, which yields the nodes on
		''' Level in the order Node.GetNext visits their parents; Level 0 returns an empty array.
		''' </summary>
		Friend Function GetIndices(Level As Integer) As Integer()
			Dim Result() As Integer = New Integer() {}

			Dim Index As Integer = 0
			Do While Index >= 0
				Dim Node As Node = m_Nodes(Index)
				If Node.m_ChildCount > 0 AndAlso Node.m_Level + 1 = Level Then
					Dim Indices() As Integer = Node.m_Children
					Dim Start As Integer = Result.GetUpperBound(0) + 1
					ReDim Preserve Result(Result.GetUpperBound(0) + Node.m_ChildCount)
					Array.Copy(Indices, 0, Result, Start, Node.m_ChildCount)
				End If
				Index = Node.GetNext
			Loop

			Return Result
		End Function

		''' <summary>
		''' The level arrays are grown to m_MaxLevel first so Compare can index every level. An
		''' exception, for instance from converting a sort key, ends the walk silently and leaves
		''' later nodes in their previous order.
		''' </summary>
		Friend Sub Sort()
			Try
				If m_LevelDataTypes.GetUpperBound(0) < m_MaxLevel Then
					ReDim Preserve m_LevelDataTypes(m_MaxLevel)
				End If
				If m_LevelSortDescs.GetUpperBound(0) < m_MaxLevel Then
					ReDim Preserve m_LevelSortDescs(m_MaxLevel)
				End If
				Dim NodeIndex As Integer = 0
				Do While NodeIndex >= 0
					' Called on the array element itself, since SortChildren replaces m_Children
					' and a copy would lose the sorted array.
					m_Nodes(NodeIndex).SortChildren()
					NodeIndex = SortGetNext(NodeIndex, m_MaxLevel)
				Loop
			Catch ex As Exception
			End Try
		End Sub
		''' <summary>
		''' Gives the next node in pre-order: first child, else next sibling, else the next sibling
		''' of the nearest ancestor having one, else -1 at the root. With root children A {a1, a2}
		''' and B, the step from a2 climbs to A and returns B; from B it returns -1.
		''' </summary>
		Private Function SortGetNext(Index As Integer, MaxLevel As Integer) As Integer
			Dim Node As Node = m_Nodes(Index)
			If Node.m_ChildCount > 0 AndAlso Node.m_Level < MaxLevel Then
				Return Node.m_Children(0)
			ElseIf Node.m_ParentIndex > -1 AndAlso m_Nodes(Node.m_ParentIndex).m_ChildCount - 1 > Node.m_ParentChildIndex Then
				Return m_Nodes(Node.m_ParentIndex).m_Children(Node.m_ParentChildIndex + 1)
			Else
				Dim ParentIndex As Integer = Node.m_ParentIndex
				If ParentIndex < 0 Then
					Return -1
				Else
					' This is Index itself, reached through the parent.
					Dim NodeIndex As Integer = m_Nodes(ParentIndex).m_Children(Node.m_ParentChildIndex)
					Do While ParentIndex >= 0 AndAlso m_Nodes(ParentIndex).m_ChildCount - 1 <= m_Nodes(NodeIndex).m_ParentChildIndex AndAlso NodeIndex > 0
						ParentIndex = m_Nodes(ParentIndex).m_ParentIndex
						NodeIndex = m_Nodes(NodeIndex).m_ParentIndex
					Loop
					If NodeIndex > 0 Then
						Return m_Nodes(ParentIndex).m_Children(m_Nodes(NodeIndex).m_ParentChildIndex + 1)
					Else
						Return -1
					End If
				End If
			End If
		End Function
		''' <summary>
		''' x and y are node indices from one m_Children array, so the direction read from y's level
		''' and the type read from x's level belong to the same level. Descending swaps operands:
		''' with decimal keys 3 and 7, Decimal.Compare(7, 3) is 1, so 3 sorts after 7. Strings
		''' ignore case; unlisted types return 0.
		''' </summary>
		Friend Function Compare(x As Object, y As Object) As Integer Implements System.Collections.IComparer.Compare
			Dim X_SortKey As Object = m_Nodes(CInt(x)).m_SortKey
			Dim Y_SortKey As Object = m_Nodes(CInt(y)).m_SortKey
			Dim LevelSortDesc As Boolean = m_LevelSortDescs(m_Nodes(CInt(y)).m_Level - 1)
			Dim LevelDataType As DataTypeEnum = m_LevelDataTypes(m_Nodes(CInt(x)).m_Level - 1)
			Select Case LevelDataType
				Case DataTypeEnum.tBoolean
					Dim X_BooleanValue As Boolean = CBool(X_SortKey)
					Dim Y_BooleanValue As Boolean = CBool(Y_SortKey)
					If LevelSortDesc Then
						Return Comparer.Default.Compare(Y_BooleanValue, X_BooleanValue)
					Else
						Return Comparer.Default.Compare(X_BooleanValue, Y_BooleanValue)
					End If
				Case DataTypeEnum.tString, DataTypeEnum.tUniqueID, DataTypeEnum.tUniqueID
					Dim x_StringValue As String = CStr(X_SortKey)
					Dim y_StringValue As String = CStr(Y_SortKey)
					If LevelSortDesc Then
						Return String.Compare(y_StringValue, x_StringValue, True)
					Else
						Return String.Compare(x_StringValue, y_StringValue, True)
					End If
				Case DataTypeEnum.tInteger, DataTypeEnum.tDecimal, DataTypeEnum.tInteger, DataTypeEnum.tLong, DataTypeEnum.tDecimal
					Dim x_DecimalValue As Decimal = CDec(X_SortKey)
					Dim y_DecimalValue As Decimal = CDec(Y_SortKey)
					If LevelSortDesc Then
						Return Decimal.Compare(y_DecimalValue, x_DecimalValue)
					Else
						Return Decimal.Compare(x_DecimalValue, y_DecimalValue)
					End If
				Case DataTypeEnum.tDate
					Dim X_DateValue As Date = CDate(X_SortKey)
					Dim Y_DateValue As Date = CDate(Y_SortKey)
					If LevelSortDesc Then
						Return Date.Compare(Y_DateValue, X_DateValue)
					Else
						Return Date.Compare(X_DateValue, Y_DateValue)
					End If
				Case DataTypeEnum.tByte
					Dim X_ByteValue As Byte = CByte(X_SortKey)
					Dim Y_ByteValue As Byte = CByte(Y_SortKey)
					If LevelSortDesc Then
						Return Comparer.Default.Compare(Y_ByteValue, X_ByteValue)
					Else
						Return Comparer.Default.Compare(X_ByteValue, Y_ByteValue)
					End If
			End Select
		End Function
		''' <summary>
		''' Level is 1-based like m_Level. Unset levels read as tString; the setter grows only to
		''' m_MaxLevel, so Level must lie between 1 and MaxLevel.
		''' </summary>
		Friend Property SortDataType(ByVal Level As Integer) As DataTypeEnum
			Get
				Level -= 1
				If Level >= 0 AndAlso Level <= m_LevelDataTypes.GetUpperBound(0) Then
					Return m_LevelDataTypes(Level)
				Else
					Return DataTypeEnum.tString
				End If
			End Get
			Set(value As DataTypeEnum)
				If m_LevelDataTypes.GetUpperBound(0) < m_MaxLevel Then
					ReDim Preserve m_LevelDataTypes(m_MaxLevel)
				End If
				m_LevelDataTypes(Level - 1) = value
			End Set
		End Property
		''' <summary>
		''' Same indexing as SortDataType; an unset level reads as False, meaning ascending.
		''' </summary>
		Friend Property SortSign(ByVal Level As Integer) As Boolean
			Get
				Level -= 1
				If Level >= 0 AndAlso Level <= m_LevelSortDescs.GetUpperBound(0) Then
					Return m_LevelSortDescs(Level)
				End If
			End Get
			Set(value As Boolean)
				If m_LevelSortDescs.GetUpperBound(0) < m_MaxLevel Then
					ReDim Preserve m_LevelSortDescs(m_MaxLevel)
				End If
				m_LevelSortDescs(Level - 1) = value
			End Set
		End Property

		Private Sub SetMaxLevel()
			m_MaxLevel = 0
			For i As Integer = 0 To m_NodeCount - 1
				m_MaxLevel = Math.Max(m_Nodes(i).m_Level, m_MaxLevel)
			Next i
		End Sub
		Friend ReadOnly Property MaxLevel As Integer
			Get
				Return m_MaxLevel
			End Get
		End Property

		Private Sub AddToChildren(ParentIndex As Integer, Index As Integer)
			' Set the ParentIndex, and push the new node Index in the ParentNode.m_Children()
			m_Nodes(Index).m_ParentIndex = ParentIndex
			Dim i As Integer = m_Nodes(ParentIndex).m_ChildCount
			Dim j As Integer = m_Nodes(ParentIndex).m_Children.GetUpperBound(0)
			' A full children array grows by m_ChildrenOverhead: upper bound 10 holds 11 children,
			' and the 12th raises it to 20. Sort trims these arrays to their exact length, so the
			' next addition after sorting grows them again.
			If j < i Then
				ReDim Preserve m_Nodes(ParentIndex).m_Children(j + m_ChildrenOverhead)
			End If
			m_Nodes(ParentIndex).m_Children(i) = Index
			m_Nodes(Index).m_ParentChildIndex = i
			m_Nodes(ParentIndex).m_ChildCount += 1
			m_Nodes(Index).m_Level = m_Nodes(ParentIndex).m_Level + 1
			m_MaxLevel = Math.Max(m_MaxLevel, m_Nodes(Index).m_Level)
		End Sub
		''' <summary>
		''' Reassigns levels below Index from its own level; m_MaxLevel is not updated here.
		''' </summary>
		Private Sub SetChildrenLevels(Index As Integer)
			With m_Nodes(Index)
				Dim Lev As Integer = .m_Level + 1
				For i As Integer = 0 To .m_ChildCount - 1
					m_Nodes(.m_Children(i)).m_Level = Lev
					If m_Nodes(.m_Children(i)).m_ChildCount > 0 Then
						SetChildrenLevels(.m_Children(i))
					End If
				Next i
			End With
		End Sub

		Partial Friend Structure Node
			''' <summary>
			''' Owning collection, used as comparer and to renumber siblings when sorting.
			''' </summary>
			Friend m_Nodes As Nodes
			Private m_Key As String
			Private m_Caption As String
			Friend m_Index As Integer
			''' <summary>
			''' Position inside the parent's m_Children.
			''' </summary>
			Friend m_ParentChildIndex As Integer
			''' <summary>
			''' -1 for the root.
			''' </summary>
			Friend m_ParentIndex As Integer
			''' <summary>
			''' Only the first m_ChildCount entries are valid.
			''' </summary>
			Friend m_Children As Integer()
			Friend m_ChildCount As Integer
			Friend m_Level As Integer
			Friend m_Value As Object
			Friend m_FormattedValue As String
			Friend m_SortKey As Object
			Friend Property Key() As String
				Get
					Return If(m_Key, "")
				End Get
				Set(value As String)
					m_Key = value
				End Set
			End Property
			Friend Property Caption() As String
				Get
					Return m_Caption
				End Get
				Set(value As String)
					m_Caption = value
				End Set
			End Property
			''' <summary>
			''' Trims m_Children to its live entries, sorts them through the owning Nodes and
			''' renumbers each child's m_ParentChildIndex; a childless node ends with an empty
			''' array.
			''' </summary>
			Friend Sub SortChildren()
				ReDim Preserve m_Children(m_ChildCount - 1)
				Array.Sort(m_Children, m_Nodes)
				For i As Integer = 0 To m_ChildCount - 1
					m_Nodes.m_Nodes(m_Children(i)).m_ParentChildIndex = i
				Next i
			End Sub
		End Structure

	End Class

	''' <summary>
	''' Event argument carrying a menu key, source identifiers and a Boolean Return value as named
	''' arguments of ControlEventArg.
	''' </summary>
	Public Class QueryMenuItemEnabled
		Inherits ControlEventArg
		Public Property Key() As String
			Get
				Return If(CStr(Me("Key")), "")
			End Get
			Set(value As String)
				Me("Key") = value
			End Set
		End Property
		''' <summary>
		''' The stored argument names drop the underscore, here SourceBOID.
		''' </summary>
		Public Property Source_BOID() As Long
			Get
				Return CLng(Me.Argument("SourceBOID"))
			End Get
			Set(value As Long)
				Me("SourceBOID") = value
			End Set
		End Property
		Public Property Source_ParentID() As Long
			Get
				Return CLng(Me.Argument("SourceParentID"))
			End Get
			Set(value As Long)
				Me("SourceParentID") = value
			End Set
		End Property
		Public Property SourcePrevious_ID() As Long
			Get
				Return CLng(Me.Argument("SourcePreviousID"))
			End Get
			Set(value As Long)
				Me("SourcePreviousID") = value
			End Set
		End Property
		Public Property SourcePrevious_BOID() As Long
			Get
				Return CLng(Me.Argument("SourcePreviousBOID"))
			End Get
			Set(value As Long)
				Me("SourcePreviousBOID") = value
			End Set
		End Property
		Public Property SourceNext_ID() As Long
			Get
				Return CLng(Me.Argument("SourceNextID"))
			End Get
			Set(value As Long)
				Me("SourceNextID") = value
			End Set
		End Property
		Public Property SourceNext_BOID() As Long
			Get
				Return CLng(Me.Argument("SourceNextBOID"))
			End Get
			Set(value As Long)
				Me("SourceNextBOID") = value
			End Set
		End Property
		Public Property [Return]() As Boolean
			Get
				Return CBool(Me.Argument("Return"))
			End Get
			Set(value As Boolean)
				Me.Argument("Return") = value
			End Set
		End Property
		Public Sub New()
			MyBase.New("QueryMenuItemEnabled")
		End Sub
	End Class

	''' <summary>
	''' Event argument carrying a start date, style and time axis type as named arguments.
	''' </summary>
	Public Class TimeScaleSettingsChanged
		Inherits ControlEventArg
		Public Sub New()
			MyBase.New("TimeScaleSettingsChanged")
		End Sub
		Public Property StartDate As Date
			Get
				Return CDate(Me.Argument("StartDate"))
			End Get
			Set(value As Date)
				Me("StartDate") = value
			End Set
		End Property
		Public Property Style As Style
			Get
				Return CType(Me.Argument("Style"), Style)
			End Get
			Set(value As Style)
				Me("Style") = value
			End Set
		End Property
		Public Property TimeAxisType As ChartAxes.Axis.X.Type
			Get
				Return CType(Me.Argument("TimeAxisType"), ChartAxes.Axis.X.Type)
			End Get
			Set(value As ChartAxes.Axis.X.Type)
				Me("TimeAxisType") = value
			End Set
		End Property
	End Class

End Class

End Namespace
