' Holds a chart's axes and, for each axis, the list of tick nodes that a renderer draws. X and
' circle axes get their nodes from table rows through CreateXAxisNodes, which drops duplicate
' category tuples and sorts them column by column, or from a date range through
' CreateXAxisTimeScale. A Y axis gets evenly stepped numeric nodes from CreateYAxisNodes after a
' rounded scale top is chosen. Position, Length and the node count drive SetNodeLength and
' ResetNodePosition, which space the nodes along the axis in pixel coordinates. Per-column text
' direction, format and sort direction live in lists indexed by value column, and sorting and
' formatted captions read them by that index.
Imports System.Drawing
Imports System.Windows.Forms
Public Class ChartAxes
    ''' <summary>
    ''' Axes are kept in insertion order, and the lookups below scan from the start, so with several
    ''' axes of one type the earliest added wins.
    ''' </summary>
    Private m_Axes As New List(Of Axis)()

    Public Sub AddAxis(ByVal Axis As Axis)
        m_Axes.Add(Axis)
    End Sub

    ''' <summary>
    ''' Removes by position; an index outside 0 to CountAxis - 1 makes List.RemoveAt throw
    ''' ArgumentOutOfRangeException.
    ''' </summary>
    Public Sub RemoveAxis(ByVal Index As Integer)
        m_Axes.RemoveAt(Index)
    End Sub

    ''' <summary>
    ''' Removes the first matching entry; nothing happens if the axis is absent.
    ''' </summary>
    Public Sub RemoveAxis(ByVal Axis As Axis)
        m_Axes.Remove(Axis)
    End Sub

    Public Sub ClearAxis()
        m_Axes.Clear()
    End Sub

    Public Function GetAxis(ByVal Index As Integer) As Axis
        Return m_Axes(Index)
    End Function

    ''' <summary>
    ''' Returns the first axis whose Type is AxisX, or Nothing when none has been added, so callers
    ''' must check the result.
    ''' </summary>
    Public Function GetXAxis() As Axis

        For Each itm As Axis In m_Axes
            If itm.Type = AxisType.AxisX Then
                Return itm
            End If
        Next

        Return Nothing
    End Function

    ''' <summary>
    ''' Does the same scan for AxisY; neither lookup ever returns a circle or Z axis.
    ''' </summary>
    Public Function GetYAxis() As Axis

        For Each itm As Axis In m_Axes
            If itm.Type = AxisType.AxisY Then
                Return itm
            End If
        Next
        Return Nothing
    End Function

    Public Function CountAxis() As Integer
        Return m_Axes.Count
    End Function

    ''' <summary>
    ''' AxisNodeSort.GetSortType picks one of these for each value from the runtime type name of a
    ''' node value.
    ''' </summary>
    Public Enum AxisSort As Integer
        SortString = 0
        SortInteger = 1
        SortDate = 2
    End Enum

    Public Enum AxisTextDirection As Integer
        Horizotal = 0
        Vertical = 1
        Rotated = 2
    End Enum

    ''' <summary>
    ''' The layout code below places nodes and computes an end point only for AxisX and AxisY;
    ''' Circle is accepted alongside AxisX when nodes are built from a table.
    ''' </summary>
    Public Enum AxisType As Integer
        AxisX = 0
        AxisY = 1
        AxisZ = 2
        Circle = 3
    End Enum
    ''' <summary>
    ''' Normal is the default for axes built from table data; the other members select a date range
    ''' in CreateXAxisTimeScale.
    ''' </summary>
    Public Enum AxisXType As Integer
        Normal = 5
        Day = 0
        Week = 1
        Month = 2
        Year = 3
        WorkWeek = 4
    End Enum

    ''' <summary>
    ''' Node is a value type, so a Node read from a List is a copy, and code that changes Position
    ''' must write the copy back into the list, as ResetNodePosition does.
    ''' </summary>
    Public Structure Node
        ''' <summary>
        ''' Holds the pixel location of the tick, filled by ResetNodePosition or directly by the Day
        ''' time scale.
        ''' </summary>
        Friend Position As Drawing.PointF
        ''' <summary>
        ''' Holds an ArrayList of column values for nodes built from a table or a date range, and a
        ''' boxed Single for Y-axis nodes made by CreateYAxisNodes.
        ''' </summary>
        Friend Value As Object
        ''' <summary>
        ''' Holds raw values read by internal column name, parallel to Value; date nodes store here
        ''' the same list object as Value.
        ''' </summary>
        Friend Keys As Object
    End Structure

    ''' <summary>
    ''' Represents one axis: its node list plus the geometry used to place the nodes. AddNode,
    ''' AddNodes and the week, month and year time scales reposition nodes themselves, but
    ''' CreateXAxisNodes and CreateYAxisNodes leave positions untouched, so set Position or call
    ''' ResetNodePosition after them.
    ''' </summary>
    Public Class Axis

        Private m_Type As AxisType = AxisType.AxisX
        Private m_ChartType As ChartRender.ChartType
        Private m_TimeScaleType As AxisXType = AxisXType.Normal
        ''' <summary>
        ''' Each constructor creates this list; every node-building method appends to it or clears
        ''' it.
        ''' </summary>
        Private m_Nodes As List(Of Node)

        Private m_Pos As Drawing.PointF
        ''' <summary>
        ''' Length is in pixels along the axis; m_NodeLength is the spacing between neighbouring
        ''' nodes and is only derived here, never set from outside.
        ''' </summary>
        Private m_Length As Single = 0
        Private m_NodeLength As Single = 0
        Private m_BorderWidth As Single = 1
        Private m_NodeLenMin As Single = 0
        Private IsGridLines As Boolean = True
        Private IsVisible As Boolean = True

        ''' <summary>
        ''' These per value column settings are indexed by column position and filled through
        ''' SetTextDirection, SetTextFormat and SetSortType.
        ''' </summary>
        Private m_TextDirection As New ArrayList()
        Private m_TextFormat As New ArrayList()
        Private m_SortTypes As New List(Of ChartRender.SortType)()

        ''' <summary>
        ''' Only CreateXAxisTimeScale sets this True, and the other builders reset it, so it tells
        ''' which builder produced the current nodes.
        ''' </summary>
        Private m_IsDate As Boolean = False
        ''' <summary>
        ''' True when the X axis was built from more than one value column; it makes SetNodeLength
        ''' divide the length by the node count for every chart type.
        ''' </summary>
        Private m_IsMultiCol As Boolean = False

        'methode de contructeur
        Public Sub New(ByVal Type As AxisType, ByVal ChartType As ChartRender.ChartType)
            ' The time scale stays Normal here, so a later CreateXAxisTimeScale call matches none
            ' of its cases and leaves the axis empty.
            m_Nodes = New List(Of Node)()

            m_Type = Type
            m_ChartType = ChartType
            m_TimeScaleType = AxisXType.Normal
        End Sub

        Public Sub New(ByVal TimeScaleType As AxisXType, ByVal ChartType As ChartRender.ChartType)
            m_Nodes = New List(Of Node)()

            ' Always creates an X axis; the time scale chosen here picks the date range
            ' CreateXAxisTimeScale generates.
            m_Type = AxisType.AxisX
            m_ChartType = ChartType
            m_TimeScaleType = TimeScaleType
        End Sub

        'proprietés de classe, activées uniquement par l'axe correspondant
        Public Property BorderWidth() As Single
            Get
                Return m_BorderWidth
            End Get
            Set(ByVal value As Single)
                m_BorderWidth = value
            End Set
        End Property

        Public Property GridLines() As Boolean
            Get
                Return IsGridLines
            End Get
            Set(ByVal value As Boolean)
                IsGridLines = value
            End Set
        End Property

        Public Property Type() As AxisType
            Get
                Return m_Type
            End Get
            Set(ByVal value As AxisType)
                m_Type = value
            End Set
        End Property

        Public Property ChartType() As ChartRender.ChartType
            Get
                Return m_ChartType
            End Get
            Set(ByVal value As ChartRender.ChartType)
                m_ChartType = value
            End Set
        End Property

        Public Property TimeScaleType() As AxisXType
            Get
                Return m_TimeScaleType
            End Get
            Set(ByVal value As AxisXType)
                m_TimeScaleType = value
            End Set
        End Property

        Public Property Visible() As Boolean
            Get
                Return IsVisible
            End Get
            Set(ByVal value As Boolean)
                IsVisible = value
            End Set
        End Property

        Public Property Position() As Drawing.PointF
            Get
                Return m_Pos
            End Get
            Set(ByVal value As Drawing.PointF)
                m_Pos = value

                ' Node positions are absolute coordinates built from m_Pos, so moving the axis
                ' re-places every node.
                ResetNodePosition()

            End Set
        End Property

        Public Property Length() As Single
            Get
                Return m_Length
            End Get
            Set(ByVal value As Single)
                m_Length = value

                ' Only the spacing is recomputed here; node positions keep their old coordinates
                ' until Position is set or ResetNodePosition is called.
                SetNodeLength()

            End Set
        End Property

        Public Property NodeLengthMin() As Single
            Get
                Return m_NodeLenMin
            End Get
            Set(ByVal value As Single)
                m_NodeLenMin = value
            End Set
        End Property

        Public ReadOnly Property NodeLength() As Single
            Get
                Return m_NodeLength
            End Get
        End Property

        Public ReadOnly Property IsDateValue() As Boolean
            Get
                Return m_IsDate
            End Get
        End Property

        ''' <summary>
        ''' Gives the far end of the axis: Length added to X for an X axis and to Y for a Y axis,
        ''' which in screen coordinates points downward; any other axis type returns the default
        ''' point (0, 0).
        ''' </summary>
        Public ReadOnly Property EndPoint() As Drawing.PointF
            Get
                Dim point As Drawing.PointF

                Select Case Type
                    Case AxisType.AxisX
                        point = New Drawing.PointF(m_Pos.X + m_Length, m_Pos.Y)

                    Case AxisType.AxisY
                        point = New Drawing.PointF(m_Pos.X, m_Pos.Y + m_Length)

                End Select

                Return point
            End Get
        End Property

        ''' <summary>
        ''' The list itself is returned, so callers can read or change the per-column entries
        ''' directly.
        ''' </summary>
        Public ReadOnly Property TextDirection() As ArrayList
            Get
                Return m_TextDirection
            End Get
        End Property

        Public ReadOnly Property TextFormat() As ArrayList
            Get
                Return m_TextFormat
            End Get
        End Property

        Public ReadOnly Property SortTypes() As List(Of ChartRender.SortType)
            Get
                Return m_SortTypes
            End Get
        End Property

        Public ReadOnly Property IsMultiColumnValue() As Boolean
            Get
                Return m_IsMultiCol
            End Get
        End Property

        ''' <summary>
        ''' Default property, so axis(i) returns node i; since Node is a structure, changing the
        ''' returned node does not change the list.
        ''' </summary>
        Default Public ReadOnly Property Node(ByVal NodeIndex As Integer) As Node
            Get
                Return m_Nodes(NodeIndex)
            End Get
        End Property

        Public Function CountNodes() As Integer
            Return m_Nodes.Count
        End Function

        Public Function CountValueColumns() As Integer
            ' Counts the entries in node 0's value list; this needs at least one node whose Value
            ' is an ArrayList, which rules out Y-axis nodes.
            Return CType(Node(0).Value, ArrayList).Count
        End Function

        Public Sub AddNode(ByVal node As Node)
            m_Nodes.Add(node)

            ' Every add repositions all nodes, and spacing follows the new count.
            ResetNodePosition()

        End Sub

        Public Function IndexOf(ByVal node As Node) As Integer
            Return m_Nodes.IndexOf(node)
        End Function

        ''' <summary>
        ''' Matches by Value.Equals, which fits Y-axis nodes holding boxed Singles; returns -1 when
        ''' nothing matches.
        ''' </summary>
        Public Function IndexOf(ByVal value As Object) As Integer

            For i As Integer = 0 To m_Nodes.Count - 1
                If m_Nodes(i).Value.Equals(value) Then
                    Return i
                End If
            Next

            Return -1
        End Function

        ''' <summary>
        ''' Finds the first node whose value list equals ValueList position by position, comparing
        ''' only as many entries as the node holds; ValueList must be at least that long or the
        ''' index read throws.
        ''' </summary>
        Public Function IndexOf(ByVal ValueList As ArrayList) As Integer
            For i As Integer = 0 To m_Nodes.Count - 1
                Dim myList As ArrayList = CType(Node(i).Value, ArrayList)

                Dim EqualCount As Integer = 0
                For j As Integer = 0 To myList.Count - 1
                    If myList(j).Equals(ValueList(j)) Then
                        EqualCount += 1
                    End If
                Next

                ' All compared entries matched; for example, node {"A", 2} and ValueList {"A", 2}
                ' give EqualCount 2 and return i.
                If EqualCount = myList.Count Then
                    Return i
                End If
            Next

            Return -1
        End Function

        Public Sub SetTextDirection(ByVal ColumnIndex As Integer, ByVal Direction As AxisTextDirection)
            ' When ColumnIndex is past the current list, the value is appended at the end rather
            ' than at ColumnIndex, so columns must be set in order 0, 1, 2 for indexes to line up;
            ' with one entry, ColumnIndex 3 lands at index 1.
            If m_TextDirection.Count = 0 Or m_TextDirection.Count <= ColumnIndex Then
                'adauga index
                m_TextDirection.Add(Direction)
            Else
                m_TextDirection(ColumnIndex) = Direction
            End If
        End Sub

        Public Sub SetTextFormat(ByVal ColumnIndex As Integer, ByVal Format As Object)
            ' Follows the same append-or-replace rule; GetCaptionValue reads these formats by
            ' column index.
            If m_TextFormat.Count = 0 Or m_TextFormat.Count <= ColumnIndex Then
                'adauga index
                m_TextFormat.Add(Format)
            Else
                m_TextFormat(ColumnIndex) = Format
            End If
        End Sub

        Public Sub SetSortType(ByVal ColumnIndex As Integer, ByVal Sort As ChartRender.SortType)
            ' Follows the same append-or-replace rule; SortNodes reads m_SortTypes(i) for each
            ' value column, so one entry per column must exist before CreateXAxisNodes sorts.
            If m_SortTypes.Count = 0 Or m_SortTypes.Count <= ColumnIndex Then
                'adauga index
                m_SortTypes.Add(Sort)
            Else
                m_SortTypes(ColumnIndex) = Sort
            End If
        End Sub

        ''' <summary>
        ''' Returns the length of the shortest run of consecutive nodes sharing the same value in
        ''' ColumnIndex; column values A, A, B, B, B, C give runs 2, 3, 1 and return 1. At least one
        ''' node is needed.
        ''' </summary>
        Public Function CountMinNodes(ByVal ColumnIndex As Integer) As Integer
            Dim MinNode As Integer = Integer.MaxValue
            Dim PrevValue As Object = CType(Node(0).Value, ArrayList)(ColumnIndex)
            Dim CrtNode As Integer = 1

            For i As Integer = 1 To m_Nodes.Count - 1
                Dim crtValue As Object = CType(Node(i).Value, ArrayList)(ColumnIndex)
                If PrevValue.Equals(crtValue) Then
                    CrtNode += 1
                Else
                    If CrtNode < MinNode Then
                        MinNode = CrtNode
                    End If

                    PrevValue = crtValue
                    CrtNode = 1
                End If
            Next

            ' Closes the last run, which the loop never compares because no differing value
            ' follows it.
            If CrtNode < MinNode Then
                MinNode = CrtNode
            End If

            Return MinNode
        End Function

        ''' <summary>
        ''' Tracks the winning index in ValMaxStr, starting at 0, so node 0's value comes back when
        ''' nothing beats length 0 or value 0, as with all-negative numbers. Strings and dates win
        ''' by text length and numbers by size; Single values 0, 10, 20 return 20. An empty list
        ''' makes the final read throw.
        ''' </summary>
        Public Function GetMaxValue() As Object
            Dim NodeLenMax As Integer = 0
            Dim ValMaxStr As Integer = 0
            Dim ValMaxDouble As Double = 0

            For i As Integer = 0 To m_Nodes.Count - 1
                Dim nod As Node = m_Nodes(i)
                Select Case nod.Value.GetType().Name
                    Case "String", "DateTime"
                        If NodeLenMax < CStr(nod.Value).Length Then
                            NodeLenMax = CStr(nod.Value).Length
                            ValMaxStr = i
                        End If

                    Case "Int32", "Int16", "Int64"
                        If ValMaxDouble < CInt(nod.Value) Then
                            ValMaxDouble = CInt(nod.Value)
                            ValMaxStr = i
                        End If

                    Case "Double"
                        If ValMaxDouble < CDbl(nod.Value) Then
                            ValMaxDouble = CDbl(nod.Value)
                            ValMaxStr = i
                        End If

                    Case "Single"
                        If ValMaxDouble < CType(nod.Value, Single) Then
                            ValMaxDouble = CType(nod.Value, Single)
                            ValMaxStr = i
                        End If

                    Case "Decimal"
                        If ValMaxDouble < CType(nod.Value, Decimal) Then
                            ValMaxDouble = CType(nod.Value, Decimal)
                            ValMaxStr = i
                        End If

                End Select
            Next

            Return m_Nodes(ValMaxStr).Value
        End Function

        Public Function GetMaxValue(ByVal ColumnIndex As Integer) As Object
            ' Only the type of column ColumnIndex in node 0 picks the comparison used for every
            ' node; the winning node's value in that column is returned.
            Dim valueType As System.Type = CType(Node(0).Value, ArrayList)(ColumnIndex).GetType()

            Dim NodeLenMax As Integer = 0
            Dim ValMaxStr As Integer = 0
            Dim ValMaxDouble As Double = 0

            For i As Integer = 0 To m_Nodes.Count - 1
                Dim crtValue As Object = CType(Node(i).Value, ArrayList)(ColumnIndex)
                Select Case valueType.Name
                    Case "String", "DateTime"
                        If NodeLenMax < CStr(crtValue).Length Then
                            NodeLenMax = CStr(crtValue).Length
                            ValMaxStr = i
                        End If

                    Case "Int16", "Int32", "Int64"
                        If ValMaxDouble < CInt(crtValue) Then
                            ValMaxDouble = CInt(crtValue)
                            ValMaxStr = i
                        End If

                    Case "Double"
                        If ValMaxDouble < CDbl(crtValue) Then
                            ValMaxDouble = CDbl(crtValue)
                            ValMaxStr = i
                        End If

                    Case "Single"
                        If ValMaxDouble < CType(crtValue, Single) Then
                            ValMaxDouble = CType(crtValue, Single)
                            ValMaxStr = i
                        End If

                    Case "Decimal"
                        If ValMaxDouble < CType(crtValue, Decimal) Then
                            ValMaxDouble = CType(crtValue, Decimal)
                            ValMaxStr = i
                        End If

                End Select
            Next

            Return CType(m_Nodes(ValMaxStr).Value, ArrayList)(ColumnIndex)
        End Function

        ''' <summary>
        ''' Joins each node's values with " - " and keeps the longest caption, with earlier nodes
        ''' winning ties; with no nodes it returns an empty string.
        ''' </summary>
        Public Function GetMaxText() As String
            Dim captionMax As String = ""
            For Each itm As Node In m_Nodes
                Dim caption As String = ""
                Dim val As ArrayList = CType(itm.Value, ArrayList)
                For j As Integer = 0 To val.Count - 1
                    caption &= val(j).ToString()

                    If j < val.Count - 1 Then
                        caption &= " - "
                    End If
                Next

                If captionMax.Length < caption.Length Then
                    captionMax = caption
                End If
            Next

            Return captionMax
        End Function

        ''' <summary>
        ''' Returns one entry per node, in node order, taken from column ColumnIndex of each value
        ''' list.
        ''' </summary>
        Public Function GetValues(ByVal ColumnIndex As Integer) As ArrayList
            Dim Values As New ArrayList()
            For Each itm As Node In m_Nodes
                Values.Add(CType(itm.Value, ArrayList)(ColumnIndex))
            Next
            Return Values
        End Function

        ''' <summary>
        ''' Joins the node's column values with " - ", formatting each with VB's Format function and
        ''' that column's TextFormat entry.
        ''' </summary>
        Public Function GetCaptionValue(ByVal IndexNode As Integer, Optional ByVal IsFormat As Boolean = True) As String
            Dim caption As String = ""
            Dim val As ArrayList = CType(Node(IndexNode).Value, ArrayList)
            For j As Integer = 0 To val.Count - 1
                ' IIf evaluates both branches, so m_TextFormat needs an entry for every column
                ' even when IsFormat is False.
                Dim ValueStr As String = IIf(IsFormat, Format(val(j), m_TextFormat(j).ToString()), val(j)).ToString()
                caption &= ValueStr

                If j < val.Count - 1 Then
                    caption &= " - "
                End If
            Next
            Return caption
        End Function

        ''' <summary>
        ''' Sums DataColumn per X node over all table rows and returns the largest sum; nodes X and
        ''' Y with rows (X, 3), (X, 4), (Y, 5) give sums 7 and 5 and return 7. Rows whose category
        ''' tuple matches no node are skipped, and the result is never below 0.
        ''' </summary>
        Public Function CalculateExternalMaxStackedValue(Table As Tools.Table, DataColumn As ChartSeries.Column, CategoryColumns As List(Of ChartSeries.Column)) As Double
            Dim MAX As Double = 0
            Dim summ As Double() = New Double(m_Nodes.Count - 1) {}


            For i As Integer = 0 To m_Nodes.Count - 1
                summ(i) = 0
            Next

            For i As Integer = 0 To Table.RowCount - 1
                Dim axisValues As New ArrayList()

                ' The tuple is built in CategoryColumns order and matched position by position
                ' against node values, so this order must match how the node values are stored.
                For Each item As ChartSeries.Column In CategoryColumns
                    axisValues.Add(Table.GetValue(i, item.InternalName))
                Next


                Dim Index As Integer = IndexOf(axisValues)
                If Index <> -1 Then
                    summ(Index) += CDbl(Table.GetValue(i, DataColumn.InternalName))
                End If
            Next


            For Each item As Double In summ
                If item > MAX Then
                    MAX = item
                End If
            Next

            Return MAX
        End Function

        ''' <summary>
        ''' Replaces the nodes with the values 0, dy, 2dy and so on up to a rounded top; MaxValue
        ''' 37.2 gives top 40, dy 10 and nodes 0, 10, 20, 30, 40. Other axis types keep their nodes
        ''' but still clear both flags.
        ''' </summary>
        Public Sub CreateYAxisNodes(ByVal MaxValue As Double)
            m_IsMultiCol = False
            m_IsDate = False
            If m_Type = AxisType.AxisY Then
                Dim dy As Integer = 0
                Dim Max As Integer = CalculateYMax(MaxValue)
                Dim NoNodes As Integer = 0

                ' Max is passed ByRef and may be raised by one in CalculateDy's last branch, so
                ' the loop below uses the adjusted value.
                CalculateDy(Max, NoNodes, dy) 'calculam numarul de notch-uri si distanta dintre ele

                m_Nodes.Clear()
                ' The loop counter is Single, so node values are boxed Singles; the loop includes
                ' Max itself, giving one more node than Max / dy.
                For i As Single = 0 To Max Step dy

                    Dim nod As New Node()
                    nod.Value = i

                    m_Nodes.Add(nod)
                Next
            End If
        End Sub
        ''' <summary>
        ''' Rounds Max up to a readable scale top based on its leading digit. For Max 37.2: TheMax
        ''' 38, Power1 10, Power2 5, Quotient 3, Rem 8 is not below 5, so 40. Max 32 gives Rem 2 and
        ''' 35. Zero returns 10.
        ''' </summary>
        Private Function CalculateYMax(ByVal Max As Double) As Integer
            If Max = 0 Then
                Return 10
            End If

            Dim TheMax As Integer = CInt(Math.Ceiling(Max))

            Dim NoDigits As Integer = TheMax.ToString().Length
            Dim Power1 As Integer = CInt(Math.Pow(10, NoDigits - 1))
            ' Half of Power1 when there are two or more digits; for a single digit CInt(0.1) is 0,
            ' so Power2 is 0.
            Dim Power2 As Integer = 5 * CInt(Math.Pow(10, NoDigits - 2))
            Dim ScaleTop As Integer = 0

            Dim Quotient As Integer = TheMax \ Power1
            Dim [Rem] As Integer = TheMax Mod Power1

            If [Rem] > 0 Then
                If [Rem] < Power2 Then
                    ScaleTop = Quotient * Power1 + Power2
                Else
                    ScaleTop = (Quotient + 1) * Power1
                End If
            Else
                ' For exact multiples, a one-digit value gets one more (7 gives 8), a value equal
                ' to its power of ten is kept (100), and other multiples go to the next leading
                ' digit (300 gives 400).
                If NoDigits = 1 Then
                    ScaleTop = TheMax + 1
                ElseIf Power1 = TheMax Then
                    ScaleTop = TheMax
                Else
                    ScaleTop = (Quotient + 1) * Power1
                End If
            End If

            Return ScaleTop
        End Function

        ''' <summary>
        ''' Picks a step that splits max into more than three equal intervals, trying 10^(n-1), then
        ''' 5, 3 and 2 times 10^(n-2). 40 gives step 10 (four intervals) and 35 gives 5 (seven). 100
        ''' gets too few intervals with 100 and 50, no exact fit with 30, and ends with 20 (five). A
        ''' one-digit max steps by 1.
        ''' </summary>
        Private Sub CalculateDy(ByRef max As Integer, ByRef NoNodes As Integer, ByRef dY As Integer)
            Dim NoDigits As Integer = max.ToString().Length
            Dim Power As Integer = CInt(Math.Pow(10, NoDigits - 1))

            If NoDigits = 1 Or (max Mod Power = 0 AndAlso max / Power > 3) Then
                NoNodes = CInt(max / Power)
                dY = Power
                Return
            End If

            Dim Power2 As Integer = 5 * CInt(Math.Pow(10, NoDigits - 2))
            If max Mod Power2 = 0 AndAlso max / Power2 > 3 Then
                NoNodes = CInt(max / Power2)
                dY = Power2
                Return
            End If

            Dim Power3 As Integer = 3 * CInt(Math.Pow(10, NoDigits - 2))
            If max Mod Power3 = 0 AndAlso max / Power3 > 3 Then
                NoNodes = CInt(max / Power3)
                dY = Power3
                Return
            End If

            Dim Power4 As Integer = 2 * CInt(Math.Pow(10, NoDigits - 2))
            If max Mod Power4 = 0 AndAlso max / Power4 > 3 Then
                NoNodes = CInt(max / Power4)
                dY = Power4
                Return
            End If

            ' No divisor fitted, so max is raised by one and the step falls back to 2 times
            ' 10^(n-2); max is ByRef, so the caller's loop limit grows too.
            max += 1
            NoNodes = CInt(max / Power4)
            dY = Power4
        End Sub

        ''' <summary>
        ''' Extends a numeric axis by NoNodes values continuing its step, or removes -NoNodes nodes
        ''' from the end when NoNodes is not positive, then lays the axis out again. Nodes 0 to 40
        ''' in steps of 10 with NoNodes 2 gain 50 and 60. The step needs at least two nodes.
        ''' </summary>
        Public Sub AddNodes(ByVal NoNodes As Integer)
            If NoNodes > 0 Then
                ' CInt rounds the Single values, so the step is taken as a whole number.
                Dim increment As Integer = CInt(Node(1).Value) - CInt(Node(0).Value)
                Dim Max As Integer = CInt(GetMaxValue())

                For i As Integer = 1 To NoNodes
                    Dim nod As New Node()
                    nod.Value = Max + increment * i

                    m_Nodes.Add(nod)
                Next
            Else
                SubtractNodes(NoNodes * (-1))
            End If

            SetNodeLength()

            ' ResetNodePosition runs SetNodeLength again before placing nodes, giving the same
            ' spacing.
            ResetNodePosition()
        End Sub
        ''' <summary>
        ''' Removes nodes from the end one by one; asking for more than the node count makes
        ''' RemoveAt throw once the list is empty.
        ''' </summary>
        Private Sub SubtractNodes(ByVal NoNodes As Integer)
            Dim index As Integer = m_Nodes.Count - 1

            For i As Integer = 1 To NoNodes
                m_Nodes.RemoveAt(index)

                index -= 1

            Next
        End Sub


        ''' <summary>
        ''' The last node holds the top of the scale because CreateYAxisNodes builds values in
        ''' ascending order; non-Y axes return -1.
        ''' </summary>
        Public Function GetYMaxNodeValue() As Double
            If m_Type <> AxisType.AxisY Then
                Return -1
            End If

            Return CDbl(Node(m_Nodes.Count - 1).Value)
        End Function

        ''' <summary>
        ''' Appends one node per distinct tuple of ValueColumn values across the table rows, then
        ''' sorts. Existing nodes are kept, and IsContain prevents duplicates across repeated calls.
        ''' With no value columns, a single "n/a" node with empty keys is added instead, for any
        ''' axis type.
        ''' </summary>
        Public Sub CreateXAxisNodes(ByVal Table As Tools.Table, ByVal ValueColumn As List(Of ChartSeries.Column), ByVal DataColumn As ChartSeries.Column)

            If ValueColumn.Count = 0 Then
                m_IsMultiCol = False
                m_IsDate = False
                Dim value As New ArrayList()
                value.Add("n/a")

                If Not IsContain(value) Then

                    Dim nod As New Node()
                    nod.Value = value
                    Dim keys As New ArrayList()
                    nod.Keys = keys
                    m_Nodes.Add(nod)
                End If
            Else
                If ValueColumn.Count > 1 Then
                    m_IsMultiCol = True
                Else
                    m_IsMultiCol = False
                End If

                m_IsDate = False
                ' Only X and circle axes take table values; other types change nothing but the
                ' flags.
                If m_Type = AxisType.AxisX Or (m_Type = AxisType.Circle) Then
                    For i As Integer = 0 To Table.RowCount - 1
                        Dim value As New ArrayList()
                        Dim keys As New ArrayList()

                        ' Columns are read from last to first, so value(0) holds the last column
                        ' of ValueColumn and sorting starts from it.
                        For k As Integer = ValueColumn.Count - 1 To 0 Step -1
                            Dim item As ChartSeries.Column = ValueColumn(k)
                            ' Display values come from the translated column when its name is set;
                            ' keys always use the internal name.
                            Dim str As String = IIf(item.TranslatedColumnName = "", item.InternalName, item.TranslatedColumnName).ToString()

                            value.Add(Table.GetValue(i, str))
                            keys.Add(Table.GetValue(i, item.InternalName))

                        Next


                        If Not IsContain(value) Then
                            Dim nod As New Node()
                            nod.Value = value
                            nod.Keys = keys
                            m_Nodes.Add(nod)
                        End If
                    Next

                    ' SortNodes reads node 0 and m_SortTypes(0), so it runs only when nodes exist.
                    If m_Nodes.Count > 0 Then
                        SortNodes()
                    End If
                End If
            End If
        End Sub


        ''' <summary>
        ''' Sorts by column 0. Then, for each later column i, it sorts every contiguous run of equal
        ''' values in columns 0 to i - 1 by column i. List.Sort is not stable, so nodes that compare equal
        ''' may change order.
        ''' </summary>
        Private Sub SortNodes()

            ' The column count comes from node 0, and every node is expected to hold the same
            ' number of values.
            Dim column As Integer = CType(Me.Node(0).Value, ArrayList).Count

            m_Nodes.Sort(New AxisNodeSort(0, m_SortTypes(0)))
            For i As Integer = 1 To column - 1
                ' Distinct prefixes of columns 0 to i - 1, joined with "_", identify the groups to
                ' sort within; nodes (A, 2), (A, 1), (B, 5) form groups "A" and "B".
                Dim valueList As ArrayList = GetDistinctValueList(i - 1)

                For Each value As Object In valueList
                    Dim startIndex As New ArrayList()
                    Dim countIndex As New ArrayList()
                    GetIndexRange(value, i - 1, startIndex, countIndex)

                    For j As Integer = 0 To startIndex.Count - 1
                        ' Sorting a range leaves nodes outside it in place, so the order from
                        ' earlier columns survives.
                        m_Nodes.Sort(CInt(startIndex(j)), CInt(countIndex(j)), New AxisNodeSort(i, m_SortTypes(i)))
                    Next
                Next
            Next
        End Sub

        ''' <summary>
        ''' Builds each node's key from its first ColumnIndex + 1 values joined by "_", keeps
        ''' distinct keys and sorts them as strings; because the groups are separate ranges, this
        ''' order only decides which group is sorted first.
        ''' </summary>
        Private Function GetDistinctValueList(ByVal ColumnIndex As Integer) As ArrayList
            Dim valueList As New ArrayList()
            valueList.Add(String.Join("_", CType(Node(0).Value, ArrayList).GetRange(0, ColumnIndex + 1).ToArray()))


            For i As Integer = 1 To m_Nodes.Count - 1
                Dim value As Object = String.Join("_", CType(Node(i).Value, ArrayList).GetRange(0, ColumnIndex + 1).ToArray())

                If valueList.IndexOf(value) = -1 Then
                    valueList.Add(value)
                End If
            Next

            valueList.Sort()

            Return valueList
        End Function

        ''' <summary>
        ''' Reports every contiguous run of nodes whose prefix key equals Value, as parallel start
        ''' and count lists; keys A, A, B, A give runs (0, 2) and (3, 1).
        ''' </summary>
        Private Sub GetIndexRange(ByVal Value As Object, ByVal ColumnIndex As Integer, ByRef StartIndex As ArrayList, ByRef CountIndex As ArrayList)
            Dim startI As Integer = -1
            Dim count As Integer = 0

            For i As Integer = 0 To m_Nodes.Count - 1
                Dim nodeKey As Object = String.Join("_", CType(Node(i).Value, ArrayList).GetRange(0, ColumnIndex + 1).ToArray())

                If Value.Equals((nodeKey)) Then
                    If startI = -1 Then
                        startI = i
                    End If

                    count += 1
                Else
                    If startI <> -1 Then
                        StartIndex.Add(startI)
                        CountIndex.Add(count)

                        startI = -1
                        count = 0
                    End If
                End If

                ' Closes a run that reaches the last node, which the Else branch never sees.
                If i = m_Nodes.Count - 1 AndAlso startI <> -1 AndAlso StartIndex.IndexOf(startI) = -1 Then
                    StartIndex.Add(startI)
                    CountIndex.Add(count)
                End If
            Next
        End Sub

        ''' <summary>
        ''' True when some node's values equal Value position by position over the stored node's
        ''' length; Value must be at least as long as each stored list.
        ''' </summary>
        Private Function IsContain(ByVal Value As ArrayList) As Boolean
            For Each item As Node In m_Nodes
                Dim val As ArrayList = CType(item.Value, ArrayList)
                Dim EqualCount As Integer = 0
                For i As Integer = 0 To val.Count - 1
                    If val(i).Equals(Value(i)) Then
                        EqualCount += 1
                    End If
                Next

                If EqualCount = val.Count Then
                    'gasit
                    Return True
                End If
            Next

            Return False
        End Function

        ''' <summary>
        ''' Recomputes spacing, then lays the nodes out from m_Pos. X nodes step right by
        ''' NodeLength; Y nodes step up from the bottom end m_Pos.Y + Length, so node 0 sits at the
        ''' bottom. A Y axis of length 200 with 5 nodes puts them at offsets 200, 150, 100, 50, 0.
        ''' Other axis types keep their positions.
        ''' </summary>
        Public Sub ResetNodePosition()

            SetNodeLength()
            For i As Integer = 0 To m_Nodes.Count - 1
                Dim nod As Node = m_Nodes(i)
                Select Case m_Type
                    Case AxisType.AxisX
                        nod.Position = New Drawing.PointF(m_Pos.X + m_NodeLength * i, m_Pos.Y)

                    Case AxisType.AxisY
                        'in cazul axis y m_pos indica punctul de sus de la final
                        nod.Position = New Drawing.PointF()
                        nod.Position = New Drawing.PointF(m_Pos.X, m_Pos.Y + m_Length - m_NodeLength * i)

                End Select
                ' Node is a structure, so the changed copy must be stored back or the new position
                ' is lost.
                m_Nodes(i) = nod
            Next
        End Sub

        ''' <summary>
        ''' Bar charts divide the length by the node count so each category gets a slot; line and
        ''' area charts divide by count - 1 so the ends meet the axis ends. Length 300 with 4 nodes
        ''' gives 75 for Bar and 100 for Line. Pie and Donut keep the previous value.
        ''' </summary>
        Private Sub SetNodeLength()
            If m_Type = AxisType.AxisX Then
                'daca se afiseaza mai multe coloane pentru axa X, indiferent de tip grafic nodelength este egal cu
                'nr. de noduri impartit la lungimea axei deoarece fiecare coloana va avea un punct corespondent
                If m_IsMultiCol Then
                    m_NodeLength = m_Length / m_Nodes.Count

                Else
                    Select Case m_ChartType
                        Case ChartRender.ChartType.Pie, ChartRender.ChartType.Donut
                        Case ChartRender.ChartType.Bar, ChartRender.ChartType.StackedBar
                            'coloane categorie
                            m_NodeLength = m_Length / m_Nodes.Count

                        Case ChartRender.ChartType.Line, ChartRender.ChartType.Area
                            ' A single line node would divide by zero, so it takes the full
                            ' length.
                            If m_Nodes.Count = 1 Then
                                m_NodeLength = m_Length
                            Else
                                m_NodeLength = m_Length / (m_Nodes.Count - 1)
                            End If
                    End Select

                End If

            ElseIf m_Type = AxisType.AxisY Then
                ' Y nodes include both 0 and the top, hence count - 1 intervals; 5 nodes over 200
                ' give 50.
                m_NodeLength = m_Length / (m_Nodes.Count - 1)
            End If

        End Sub

        ''' <summary>
        ''' Replaces the nodes with one date per slot of the chosen range: the day itself, Monday to
        ''' Sunday or Monday to Friday of its week, every day of its month, or the first of each
        ''' month of its year. Y axes are left untouched, and a Normal time scale clears the nodes
        ''' and adds none.
        ''' </summary>
        Public Sub CreateXAxisTimeScale(ByVal SelectedDate As DateTime)
            Try
                If m_Type = AxisType.AxisY Then
                    Exit Sub
                End If
                m_IsMultiCol = False
                m_IsDate = True
                m_Nodes.Clear()
                ' Only the date part is kept, so every node value falls at midnight.
                SelectedDate = SelectedDate.Date

                Select Case m_TimeScaleType
                    Case AxisXType.Day
                        m_Nodes.Clear()
                        Dim nod As New Node()
                        ' The Day node is placed directly at the axis start and NodeLength is the
                        ' full length; ResetNodePosition is not called in this case.
                        nod.Position = Position
                        Dim value As New ArrayList()
                        value.Add(SelectedDate)
                        nod.Value = value
                        Dim keys As New ArrayList()
                        keys.Add(SelectedDate)
                        nod.Keys = value
                        m_Nodes.Add(nod)

                        If m_Type = AxisType.AxisX Then
                            m_NodeLength = m_Length
                        End If

                    Case AxisXType.WorkWeek, AxisXType.Week
                        Dim date1 As DateTime
                        ' DayOfWeek counts Sunday as 0 and Monday as 1, so Monday is found by
                        ' stepping back DayOfWeek - 1 days, or 6 days from Sunday; a Wednesday (3)
                        ' steps back 2.
                        If SelectedDate.DayOfWeek = 0 Then
                            'pt duminica
                            date1 = SelectedDate.AddDays(-6)
                        Else
                            date1 = SelectedDate.AddDays(-(SelectedDate.DayOfWeek - 1))
                        End If


                        For i As Integer = 0 To 6
                            Dim nod As New Node()
                            Dim value As New ArrayList()
                            value.Add(date1.AddDays(i))
                            nod.Value = value
                            Dim keys As New ArrayList()
                            keys.Add(date1.AddDays(i))
                            nod.Keys = value
                            m_Nodes.Add(nod)
                            ' WorkWeek stops after the fifth day, Friday.
                            If m_TimeScaleType = AxisXType.WorkWeek Then
                                If i = 4 Then
                                    Exit For
                                End If
                            End If
                        Next

                        If m_Type = AxisType.AxisX Then
                            Dim NoDays As Integer
                            If m_TimeScaleType = AxisXType.Week Then
                                NoDays = 7
                            Else
                                NoDays = 5
                            End If

                            Select Case m_ChartType
                                Case ChartRender.ChartType.Bar, ChartRender.ChartType.StackedBar
                                    m_NodeLength = m_Length / NoDays
                                Case ChartRender.ChartType.Line, ChartRender.ChartType.Area
                                    m_NodeLength = m_Length / (NoDays - 1)
                            End Select


                            ' ResetNodePosition calls SetNodeLength, which for a single-column X
                            ' axis gives the same spacing as set just above, then places the
                            ' nodes.
                            ResetNodePosition()
                        End If

                    Case AxisXType.Month
                        ' The month length comes from the current culture's calendar; the
                        ' Gregorian calendar gives 29 for February in a leap year.
                        Dim NoMdays As Integer = System.Globalization.CultureInfo.CurrentCulture.Calendar.GetDaysInMonth(SelectedDate.Year, SelectedDate.Month)
                        Dim d As New DateTime(SelectedDate.Year, SelectedDate.Month, 1)
                        For i As Integer = 0 To NoMdays - 1

                            Dim nod As New Node()
                            Dim value As New ArrayList()
                            value.Add(d.AddDays(i))
                            nod.Value = value
                            Dim keys As New ArrayList()
                            keys.Add(d.AddDays(i))
                            nod.Keys = value
                            m_Nodes.Add(nod)

                        Next

                        If m_Type = AxisType.AxisX Then
                            Select Case m_ChartType
                                Case ChartRender.ChartType.Bar, ChartRender.ChartType.StackedBar
                                    m_NodeLength = m_Length / NoMdays
                                Case ChartRender.ChartType.Line, ChartRender.ChartType.Area
                                    m_NodeLength = m_Length / (NoMdays - 1)
                            End Select
                            ResetNodePosition()
                        End If

                    Case AxisXType.Year

                        Dim Ym As New DateTime(SelectedDate.Year, 1, 1)
                        ' Makes twelve nodes on the first day of each month; spacing is Length /
                        ' 12 for bars and Length / 11 for lines.
                        For i As Integer = 0 To 11

                            Dim nod As New Node()
                            Dim value As New ArrayList()
                            value.Add(Ym.AddMonths(i))
                            nod.Value = value
                            Dim keys As New ArrayList()
                            keys.Add(Ym.AddMonths(i))
                            nod.Keys = value
                            m_Nodes.Add(nod)
                        Next


                        If m_Type = AxisType.AxisX Then
                            Select Case m_ChartType
                                Case ChartRender.ChartType.Bar, ChartRender.ChartType.StackedBar
                                    m_NodeLength = m_Length / 12
                                Case ChartRender.ChartType.Line, ChartRender.ChartType.Area
                                    m_NodeLength = m_Length / 11
                            End Select
                            ResetNodePosition()
                        End If
                End Select
            Catch ex As Exception
                Throw ex
            End Try
        End Sub

    End Class

    ''' <summary>
    ''' Compares two nodes on one column of their value lists for List.Sort; a Descending sort type
    ''' flips the sign of the result.
    ''' </summary>
    Public Class AxisNodeSort
        Implements Generic.IComparer(Of Node)
        Private m_Position As Integer
        Private m_NoTypes As Integer = 1



        Public Sub New(ByVal Position As Integer, ByVal Type As ChartRender.SortType)
            m_Position = Position
            If Type = ChartRender.SortType.Descending Then
                m_NoTypes = -1
            End If
        End Sub

        Public Function Compare(ByVal node1 As Node, ByVal node2 As Node) As Integer Implements System.Collections.Generic.IComparer(Of Node).Compare
            Dim valueNode1 As ArrayList = CType(node1.Value, ArrayList)
            Dim valueNode2 As ArrayList = CType(node2.Value, ArrayList)

            ' Only node1's value picks the comparison kind, so node2's value in the same column is
            ' expected to have the same type.
            Select Case GetSortType(valueNode1(m_Position))

                Case AxisSort.SortString
                    Return valueNode1(m_Position).ToString().CompareTo(valueNode2(m_Position).ToString()) * m_NoTypes

                Case AxisSort.SortDate
                    Return Date.Compare(CType(valueNode1(m_Position), Date), CType(valueNode2(m_Position), Date)) * m_NoTypes

                Case AxisSort.SortInteger
                    If CType(valueNode1(m_Position), Integer) > CType(valueNode2(m_Position), Integer) Then
                        Return 1 * m_NoTypes
                    ElseIf CType(valueNode1(m_Position), Integer) < CType(valueNode2(m_Position), Integer) Then
                        Return -1 * m_NoTypes
                    Else
                        ' Equal values return 0 in either direction.
                        Return 0
                    End If

            End Select
        End Function

        ''' <summary>
        ''' Maps the runtime type name to a comparison kind. Any other type, such as Single or
        ''' Double, matches no case, so the function returns the default 0, SortString, and such
        ''' values are compared by their ToString text.
        ''' </summary>
        Private Function GetSortType(ByVal Value As Object) As AxisSort
            Select Case Value.GetType().Name

                Case "Int32"
                    Return AxisSort.SortInteger

                Case "DateTime", "Date"
                    Return AxisSort.SortDate

                Case "String"
                    Return AxisSort.SortString
            End Select
        End Function

    End Class

End Class
