' Lays out and draws the two axes of a chart and stores their settings in a binary stream.
' ChartAxes owns one X axis and one Y axis and hands them the chart, its series collection, a
' bar-style flag and a shared gridline pen, and each axis reads the other's position and size
' while drawing. The expected order is: fill the X axis nodes with one of its SetNodes overloads,
' call SetAxis to derive value ranges and step counts from the series, set each axis's Pos and
' Size, call Calculate on each to turn steps into pixel spacing, then call Draw and DrawGridlines.
' The Y axis reads the X axis nodes when it looks up single or stacked values, so those nodes must
' exist before SetAxis runs.
Option Explicit On
Option Strict On
Namespace Controls

    Public Class ChartAxes

        Implements IDisposable

        Dim m_Chart As Chart
        ''' <summary>
        ''' The series collection is taken from the chart once, in the constructor, and both axes
        ''' read it through this field when they compute ranges and nodes.
        ''' </summary>
        Dim m_Series As ChartSeries
        Friend m_X As Axis.X
        Friend m_Y As Axis.Y

        ''' <summary>
        ''' When True, the X axis gives every category its own slot: SetSteps adds one step, labels
        ''' and grouped text move right by half a slot, and DrawGridlines draws one line per
        ''' category.
        ''' </summary>
        Friend m_IsBarStyle As Boolean = True
        Friend m_ToDraw As Boolean = True
        ''' <summary>
        ''' One pen shared by both axes; each DrawGridlines assigns it to the drawing object before
        ''' drawing, and Dispose releases it.
        ''' </summary>
        Private m_GridlinesPen As Pen = New Pen(Color.Gray, 0.5F)

        Public Sub New(ByVal Chart As Chart)
            m_Chart = Chart
            m_Series = m_Chart.Series
            m_X = New Axis.X(Me)
            m_Y = New Axis.Y(Me)
        End Sub

        ''' <summary>
        ''' On Error Resume Next lets the remaining steps run if one of them fails, for example when
        ''' an axis was already released. The X axis clears its node list as part of its own
        ''' Dispose.
        ''' </summary>
        Friend Sub Dispose() Implements IDisposable.Dispose
            On Error Resume Next
            m_GridlinesPen.Dispose()
            m_GridlinesPen = Nothing
            m_Series = Nothing
            m_X.Dispose()
            m_X = Nothing
            m_Y.Dispose()
            m_Y = Nothing
        End Sub

        ''' <summary>
        ''' Writes format version 2. The literal 2 is an Integer, so it takes four bytes and matches
        ''' the ReadInt32 in ReadFromStream, and the field order here must stay identical to the
        ''' Version &gt; 1 branch there. A Nothing format string is written as an empty string
        ''' because BinaryWriter refuses to write a null string.
        ''' </summary>
        Friend Sub WriteToStream(ByRef Writer As System.IO.BinaryWriter)
            Writer.Write(2)
            Writer.Write(m_X.m_Visible)
            Writer.Write(m_Y.m_Visible)
            Writer.Write(m_X.m_ShowMajorGridlines)
            Writer.Write(m_Y.m_ShowMajorGridlines)
            Writer.Write(m_X.m_MaxEntered)
            Writer.Write(m_X.m_MinEntered)
            Writer.Write(m_Y.m_MaxEntered)
            Writer.Write(m_Y.m_MinEntered)
            Writer.Write(If(m_X.m_ValueFormat, ""))
            Writer.Write(If(m_Y.m_ValueFormat, ""))
            Writer.Write(CInt(m_X.m_Type))
            Writer.Write(m_Y.m_IsAutomatic)
            Writer.Write(m_Y.m_IsAutoFrom0)
        End Sub

        ''' <summary>
        ''' Reads the older layouts, versions 0 and 1, which store the whole X block first and then
        ''' the whole Y block. Version 1 appends an extra X type after the X block and two extra Y
        ''' flags after the Y block, and these replace the values read just before them. The value
        ''' formats are not part of these layouts, so they keep their current values, and a negative
        ''' version reads nothing.
        ''' </summary>
        Friend Sub OldReadFromStream(ByVal Version As Integer, ByRef reader As IO.BinaryReader)


            If Version >= 0 Then
                m_X.m_Visible = reader.ReadBoolean
                m_X.m_ShowMajorGridlines = reader.ReadBoolean
                m_X.m_Type = CType(reader.ReadInt32, Axis.X.Type)
                ' These two Booleans are read only to move the stream past them; their values are
                ' not kept.
                reader.ReadBoolean()
                reader.ReadBoolean()
                m_X.m_MaxEntered = reader.ReadDecimal
                m_X.m_MinEntered = reader.ReadDecimal

            End If
            ' For version 1 this second Int32 replaces the X type read inside the block above.
            If Version > 0 Then m_X.m_Type = CType(reader.ReadInt32, Axis.X.Type)
            If Version >= 0 Then
                m_Y.m_Visible = reader.ReadBoolean
                m_Y.m_ShowMajorGridlines = reader.ReadBoolean
                ' This Int32 is skipped only to keep the stream position in step with the layout.
                reader.ReadInt32()
                m_Y.m_IsAutomatic = reader.ReadBoolean
                m_Y.m_IsAutoFrom0 = reader.ReadBoolean
                m_Y.m_MaxEntered = reader.ReadDecimal
                m_Y.m_MinEntered = reader.ReadDecimal
            End If
            If Version > 0 Then
                m_Y.m_IsAutomatic = reader.ReadBoolean
                m_Y.m_IsAutoFrom0 = reader.ReadBoolean
            End If

        End Sub

        ''' <summary>
        ''' The leading Int32 decides the layout. Versions above 1 mirror WriteToStream field by
        ''' field. Older versions are handed to OldReadFromStream, which continues reading right
        ''' after the version number that has already been consumed here.
        ''' </summary>
        Friend Sub ReadFromStream(ByRef Reader As IO.BinaryReader)
            Dim Version As Integer = Reader.ReadInt32
            If Version > 1 Then
                m_X.m_Visible = Reader.ReadBoolean
                m_Y.m_Visible = Reader.ReadBoolean
                m_X.m_ShowMajorGridlines = Reader.ReadBoolean
                m_Y.m_ShowMajorGridlines = Reader.ReadBoolean
                m_X.m_MaxEntered = Reader.ReadDecimal
                m_X.m_MinEntered = Reader.ReadDecimal
                m_Y.m_MaxEntered = Reader.ReadDecimal
                m_Y.m_MinEntered = Reader.ReadDecimal
                m_X.m_ValueFormat = Reader.ReadString
                m_Y.m_ValueFormat = Reader.ReadString
                m_X.m_Type = CType(Reader.ReadInt32, Axis.X.Type)
                m_Y.m_IsAutomatic = Reader.ReadBoolean
                m_Y.m_IsAutoFrom0 = Reader.ReadBoolean
            Else
                OldReadFromStream(Version, Reader)
            End If
        End Sub

        ''' <summary>
        ''' Derives the value range and step count of both axes from the current data and measures
        ''' their label widths; the pixel spacing is set later by each axis's Calculate, once Pos
        ''' and Size are known.
        ''' </summary>
        Friend Sub SetAxis()
            m_Y.SetSteps()
            m_X.SetSteps()
        End Sub

        ''' <summary>
        ''' A standalone node list whose Count and Item work the same way as those of Axis.X.
        ''' </summary>
        Public Class SerieX
            Friend m_Nodes As Chart.Nodes = New Chart.Nodes

            ''' <summary>
            ''' With more than one level, the count is the number of data nodes under the root at
            ''' index 0. With a flat list, the root node at index 0 is left out, so a root plus
            ''' seven date nodes gives 7.
            ''' </summary>
            Friend ReadOnly Property Count() As Integer
                Get
                    If m_Nodes.MaxLevel > 1 Then
                        Return m_Nodes.DataNodesCount(0)
                    Else
                        Return m_Nodes.Count - 1
                    End If
                End Get
            End Property

            ''' <summary>
            ''' Maps a zero-based data position to the index of its node through GetDataNodeIndex,
            ''' then returns that node.
            ''' </summary>
            Default Friend ReadOnly Property Item(ByVal DataPosition As Integer) As Chart.Nodes.Node
                Get
                    Return m_Nodes.Item(m_Nodes.GetDataNodeIndex(DataPosition, 0, 0, False))
                End Get
            End Property

            Friend Sub Dipose()
                On Error Resume Next
                m_Nodes.Clear()
                m_Nodes = Nothing
            End Sub

        End Class

        ''' <summary>
        ''' Shared base of both axes. It keeps three ranges: the entered range
        ''' (m_MaxEntered/m_MinEntered) used in manual mode, the range found from the data
        ''' (m_Max/m_Min) set by SetSteps, and the drawn range (m_MaxCalculated/m_MinCalculated) set
        ''' by Calculate. It also holds the step count and the pixel distance between steps. Pos and
        ''' Size are set from outside and must be in place before Calculate and Draw.
        ''' </summary>
        Public MustInherit Class Axis
            Protected m_Axes As ChartAxes
            Public Pos As Point
            Public Size As Size

            Protected m_CaptionKey As String = ""
            Private m_Caption As String = ""
            Friend m_ValueFormat As String = ""
            Friend m_Visible As Boolean = True
            Friend m_ShowMajorGridlines As Boolean = False
            Protected m_Max As Decimal = 0
            Protected m_Min As Decimal = 0
            Protected m_MaxCalculated As Decimal = 0
            Protected m_MinCalculated As Decimal = 0
            Friend m_MaxEntered As Decimal = 0
            Friend m_MinEntered As Decimal = 0
            ''' <summary>
            ''' The step count before any later adjustment. The Y axis divides it in GetDivisor to
            ''' decide how many labels fit.
            ''' </summary>
            Protected m_OriginalSteps As Decimal = 0
            Protected m_Steps As Decimal = 0
            ''' <summary>
            ''' Pixels per step. On the X axis this is one category slot; on the Y axis it is one
            ''' step of m_StepDivisor value units. Draw does nothing while it is 0.
            ''' </summary>
            Protected m_WidthBetween As Integer = 0


            Public Sub New(ByVal Axes As ChartAxes)
                m_Axes = Axes
            End Sub

            Friend Overridable Sub Dispose()
                m_Axes = Nothing
            End Sub

            Friend ReadOnly Property Caption() As String
                Get
                    Return m_Caption
                End Get
            End Property

            Friend ReadOnly Property Steps() As Decimal
                Get
                    Return m_Steps
                End Get
            End Property

            Friend ReadOnly Property WidthBetweenStep() As Integer
                Get
                    Return m_WidthBetween
                End Get
            End Property

            Friend ReadOnly Property MaxCalculated() As Decimal
                Get
                    Return m_MaxCalculated
                End Get
            End Property

            Friend ReadOnly Property MinCalculated() As Decimal
                Get
                    Return m_MinCalculated
                End Get
            End Property

            Friend ReadOnly Property Max() As Decimal
                Get
                    Return m_Max
                End Get
            End Property

            Friend ReadOnly Property Min() As Decimal
                Get
                    Return m_Min
                End Get
            End Property

            ''' <summary>
            ''' A fixed 5 pixels, used as the tick length and as the gap between an axis line and
            ''' its labels.
            ''' </summary>
            Friend ReadOnly Property StepSize() As Integer
                Get
                    Return 5
                End Get
            End Property

            ''' <summary>
            ''' Keeps the key and resolves the displayed caption at once through the business item
            ''' of the chart's container, so a later change of captions needs another call here.
            ''' </summary>
            Friend Sub SetCaption(ByVal Key As String)
                m_CaptionKey = Key
                m_Caption = m_Axes.m_Chart.Container.BusinessItem.GetCaptionByKey(m_CaptionKey)
            End Sub

            ''' <summary>
            ''' Category axis. It is built from a tree of nodes, either a run of dates or the merged
            ''' X nodes of the series, and it draws either one row of labels or several grouped
            ''' rows, one row per node level.
            ''' </summary>
            Public Class X
                Inherits Axis

                ''' <summary>
                ''' Horizontal padding in pixels. Calculate removes it twice from the usable width,
                ''' and GetBorderOffset adds it back at the first and last slots.
                ''' </summary>
                Friend m_BorderOffset As Integer = 4
                Friend m_Nodes As Chart.Nodes
                ''' <summary>
                ''' Selects how many date nodes SetNodes(StartDate) creates and how their labels are
                ''' formatted. Its numeric value is persisted as an Int32.
                ''' </summary>
                Friend m_Type As Type = Type.Week

                ''' <summary>
                ''' Keyed by the Integer node level, 1 to MaxLevel, and holding LevelMaxInfo values.
                ''' SetMaxInfos rebuilds it; MaxTextWidth and DrawingDirection read it. A level that
                ''' is not present converts to a default structure, which has width 0 and a
                ''' direction of 0 that matches no enum member.
                ''' </summary>
                Private m_LevelMaxInfos As New Hashtable

                Public Sub New(ByVal Axes As ChartAxes)
                    MyBase.New(Axes)
                    m_ShowMajorGridlines = False
                    m_Nodes = New Chart.Nodes
                End Sub

                Friend Overrides Sub Dispose()
                    MyBase.Dispose()
                    m_Nodes.Clear()
                    m_Nodes = Nothing
                End Sub

                Friend ReadOnly Property Count() As Integer
                    Get
                        If m_Nodes.MaxLevel > 1 Then
                            Return m_Nodes.DataNodesCount(0)
                        Else
                            Return m_Nodes.Count - 1
                        End If
                    End Get
                End Property

                Default Friend ReadOnly Property Item(ByVal DataPosition As Integer) As Chart.Nodes.Node
                    Get
                        Return m_Nodes.Item(m_Nodes.GetDataNodeIndex(DataPosition, 0, 0, False))
                    End Get
                End Property

                ''' <summary>
                ''' Moves the start date to the beginning of its period. A Nothing date becomes
                ''' today. Week and WorkWeek go back to the Monday of that week, so a Thursday loses
                ''' 3 days. Month goes to day 1 and Year to January 1. Day and Normal are left
                ''' unchanged.
                ''' </summary>
                Private Function CheckStartDate(ByVal StartDate As Date, ByVal AxisType As Type) As Date
                    If StartDate = Nothing Then StartDate = Today

                    Select Case AxisType
                        Case Type.Week, Type.WorkWeek
                            Select Case StartDate.DayOfWeek
                                Case DayOfWeek.Monday
                                    StartDate = StartDate
                                Case DayOfWeek.Tuesday
                                    StartDate = StartDate.AddDays(-1)
                                Case DayOfWeek.Wednesday
                                    StartDate = StartDate.AddDays(-2)
                                Case DayOfWeek.Thursday
                                    StartDate = StartDate.AddDays(-3)
                                Case DayOfWeek.Friday
                                    StartDate = StartDate.AddDays(-4)
                                Case DayOfWeek.Saturday
                                    StartDate = StartDate.AddDays(-5)
                                Case DayOfWeek.Sunday
                                    StartDate = StartDate.AddDays(-6)
                            End Select
                        Case Type.Month
                            StartDate = New Date(StartDate.Year, StartDate.Month, 1)
                        Case Type.Year
                            StartDate = New Date(StartDate.Year, 1, 1)
                    End Select

                    Return StartDate
                End Function


                ''' <summary>
                ''' Adds one root node per date of the period that starts at StartDate. Week gives 7
                ''' nodes, WorkWeek 5 (Monday to Friday, because the start is aligned to Monday),
                ''' Month the number of days in that month, Year 12 (one per month), and any other
                ''' type 1. The list is not cleared first, and a date whose CStr key already exists
                ''' is skipped, so calling this again with a different period extends the list.
                ''' </summary>
                Friend Sub SetNodes(ByVal StartDate As DateTime)
                    StartDate = CheckStartDate(StartDate, m_Type)

                    Dim countDates As Integer = 1
                    Dim dateFormat As String
                    Dim dateKey As String

                    Select Case m_Type
                        Case Type.Week
                            countDates = 7
                        Case Type.WorkWeek
                            countDates = 5
                        Case Type.Month
                            countDates = DateTime.DaysInMonth(StartDate.Year, StartDate.Month)
                        Case Type.Year
                            countDates = 12
                    End Select

                    ' When no value format is set, a default is chosen: "dd" for Day and Month,
                    ' the full month name for Year, and the named "Short Date" format of VB's
                    ' Format for the other types.
                    dateFormat = m_ValueFormat
                    Select Case dateFormat
                        Case ""
                            Select Case m_Type
                                Case Type.Day, Type.Month
                                    dateFormat = "dd"
                                Case Type.Year
                                    dateFormat = "MMMM"
                                Case Else
                                    dateFormat = "Short Date"
                            End Select
                    End Select

                    For i As Integer = 0 To countDates - 1
                        dateKey = Format(StartDate, dateFormat)
                        If Not m_Nodes.KeyExists(CStr(StartDate)) Then m_Nodes.AddToRoot(CStr(StartDate), StartDate, dateKey, BW2Global.DataTypeEnum.tDate, BW2Global.DataTypeEnum.tString)

                        ' Year moves forward one month per node; all other types move forward one
                        ' day.
                        Select Case m_Type
                            Case Type.Year
                                StartDate = StartDate.AddMonths(1)
                            Case Else
                                StartDate = StartDate.AddDays(1)
                        End Select
                    Next
                End Sub

                ''' <summary>
                ''' Rebuilds the node list as the union of the X nodes of every series that has
                ''' data, is enabled, and is not drawn as a pie or donut. The loop starts at 1 to
                ''' skip each series' root node. When a key appears in several series, the first
                ''' series' node is kept. Each node is copied with the parent index it had in its
                ''' own series, together with that series' sort sign and sort data type for its
                ''' level.
                ''' </summary>
                Friend Sub SetNodes()
                    Dim SerieX As ChartSeries.Serie
                    Dim xY As Chart.Nodes.Node

                    m_Nodes.Clear()
                    For i As Integer = 0 To m_Axes.m_Series.Count - 1
                        SerieX = m_Axes.m_Series.Item(i)
                        If SerieX.HasData AndAlso SerieX.m_Enabled AndAlso SerieX.RenderHint.Renderer.m_Type <> ChartRenderer.Type.Pie AndAlso SerieX.RenderHint.Renderer.m_Type <> ChartRenderer.Type.Donut Then
                            For j As Integer = 1 To SerieX.m_X.m_Nodes.Count - 1
                                xY = SerieX.m_X.m_Nodes.Item(j)
                                If Not m_Nodes.KeyExists(xY.Key) Then m_Nodes.Add(xY.m_ParentIndex, xY.Key, xY.m_Value, xY.m_FormattedValue, xY.m_SortKey, xY.Caption, SerieX.m_X.m_Nodes.SortSign(xY.m_Level), SerieX.m_X.m_Nodes.SortDataType(xY.m_Level))
                            Next
                        End If
                    Next i
                    ' Sorts only when there is more than the root node.
                    If m_Nodes.Count > 1 Then
                        m_Nodes.Sort()
                    End If
                End Sub

                ''' <summary>
                ''' How DrawGrouped lays out the labels of one level: on one line, rotated 90
                ''' degrees, or wrapped onto two lines.
                ''' </summary>
                Friend Enum LevelDrawingDirection
                    Horizontal = 1
                    Vertical = 2
                    TwoLines = 3
                End Enum
                Friend Structure LevelMaxInfo
                    Friend Width As Integer
                    Friend DrawingDirection As LevelDrawingDirection
                End Structure
                ''' <summary>
                ''' LevelMaxInfo is a structure, so the value read from the Hashtable is a copy. It
                ''' has to be stored back after the direction changes, or the change is lost. A
                ''' level that is not present starts from the default structure and keeps width 0.
                ''' </summary>
                Friend Sub SetMaxInfo(ByVal Level As Integer, ByVal DrawingDirection As LevelDrawingDirection)

                    Dim Infos As LevelMaxInfo = CType(m_LevelMaxInfos.Item(Level), LevelMaxInfo)
                    Infos.DrawingDirection = DrawingDirection
                    m_LevelMaxInfos.Item(Level) = Infos


                End Sub

                Friend ReadOnly Property DrawingDirection(ByVal Level As Integer) As LevelDrawingDirection
                    Get
                        Return CType(m_LevelMaxInfos.Item(Level), LevelMaxInfo).DrawingDirection
                    End Get
                End Property

                Friend ReadOnly Property MaxTextWidth(ByVal Level As Integer) As Integer
                    Get
                        Return CType(m_LevelMaxInfos.Item(Level), LevelMaxInfo).Width
                    End Get
                End Property

                ''' <summary>
                ''' For every level from 1 to MaxLevel, measures the widest trimmed label in the
                ''' chart font (the local named MaxHeight holds a width) and stores it with the
                ''' Horizontal direction. Callers can then switch directions with SetMaxInfo. Any
                ''' exception is swallowed, which can leave later levels missing, and the Graphics
                ''' object is disposed in Finally.
                ''' </summary>
                Private Sub SetMaxInfos()
                    Dim MaxHeight As Integer
                    Dim Value As String
                    Dim NodesByLevel() As Integer
                    Dim Graphics As Graphics = Nothing

                    m_LevelMaxInfos.Clear()

                    Try
                        Graphics = m_Axes.m_Chart.Container.CreateGraphics()
                        For i As Integer = 1 To m_Nodes.MaxLevel
                            MaxHeight = Integer.MinValue
                            NodesByLevel = m_Nodes.GetIndices(i)
                            Dim Infos As LevelMaxInfo
                            For j As Integer = 0 To NodesByLevel.GetUpperBound(0)
                                Value = If(m_Nodes.Item(NodesByLevel(j)).m_FormattedValue, "")
                                MaxHeight = System.Math.Max(CInt(Graphics.MeasureString(Value.Trim, m_Axes.m_Chart.m_Font).Width), MaxHeight)
                            Next
                            Infos.Width = MaxHeight
                            Infos.DrawingDirection = LevelDrawingDirection.Horizontal
                            m_LevelMaxInfos.Add(i, Infos)
                        Next
                    Catch ex As Exception
                    Finally
                        If Not Graphics Is Nothing Then Graphics.Dispose()
                    End Try
                End Sub

                ''' <summary>
                ''' Pixel distance from the axis start to the node with this key: slot width times
                ''' its data position.
                ''' </summary>
                Friend Function GetXOffset(ByVal key As String) As Integer
                    Return m_WidthBetween * m_Nodes.GetDataPosition(key)
                End Function

                Friend Function GetWidth() As Integer
                    Return CInt(m_Steps * m_WidthBetween)
                End Function

                ''' <summary>
                ''' Uses the number of data nodes under the root as the maximum and 1 as the
                ''' minimum, so a line chart with 7 categories has 6 intervals. Bar style adds one
                ''' interval so each category gets a whole slot (7). The count never drops below 1,
                ''' which keeps the division in Calculate safe; for example, no nodes gives -1, then
                ''' 0 in bar style, then 1.
                ''' </summary>
                Friend Sub SetSteps()
                    m_Max = m_Nodes.DataNodesCount(0)
                    m_Min = 1

                    m_Steps = m_Max - m_Min
                    m_OriginalSteps = m_Steps
                    If m_Axes.m_IsBarStyle = True Then m_Steps += 1
                    If m_Steps <= 0 Then m_Steps = 1

                    SetMaxInfos()
                End Sub

                ''' <summary>
                ''' Divides the width left after both border paddings by the step count and rounds
                ''' down. With Size.Width 500, 492 pixels remain, and 7 steps give 70 pixels per
                ''' slot. On this axis the drawn range is simply the node range.
                ''' </summary>
                Friend Sub Calculate()
                    Dim Width As Integer

                    Width = Me.Size.Width - 2 * m_BorderOffset
                    m_WidthBetween = CInt(System.Math.Floor(Width / m_Steps))
                    m_MaxCalculated = m_Max
                    m_MinCalculated = m_Min
                End Sub

                ''' <summary>
                ''' Centres a label in its slot. Unrotated text moves left by half its width per
                ''' line, and bar style moves it right by half the slot. With X 100, text 40 wide on
                ''' one line and a 70-pixel slot in bar style, the result is 100 - 20 + 35 = 115.
                ''' The returned Y is always Pos.Y.
                ''' </summary>
                Private Function GetStartPos(ByVal X As Integer, ByVal WidthBetween As Integer, ByVal TextWidth As Integer, ByVal ToRotate As Boolean, ByVal LinesCount As Integer) As Point
                    Dim Y As Integer = Pos.Y + StepSize
                    If ToRotate = False Then X -= CInt(TextWidth / (LinesCount) / 2)
                    If m_Axes.m_IsBarStyle Then
                        X += CInt(WidthBetween / 2)
                    End If
                    Return New Point(X, Pos.Y)
                End Function

                ''' <summary>
                ''' Returns the extra padding after a slot, and 0 when none is due. Labels pass 0 as
                ''' MaxUBound, so the first and the last index each get m_BorderOffset (4), and a
                ''' single label gets both at once (8). Ticks pass 1 and m_Steps, so padding falls
                ''' after ticks 0 and m_Steps - 1. Either way the total added matches the 2 *
                ''' m_BorderOffset that Calculate removed.
                ''' </summary>
                Private Function GetBorderOffset(ByVal Index As Integer, ByVal UBound As Integer, ByVal MaxUBound As Integer) As Integer
                    If Index = 0 _
                            OrElse Index = UBound - MaxUBound Then
                        If UBound = MaxUBound Then
                            Return (2 * m_BorderOffset)
                        Else
                            Return m_BorderOffset
                        End If
                    End If
                End Function

                ''' <summary>
                ''' Draws one row per level, starting with MaxLevel next to the axis line and ending
                ''' with level 1 furthest from it. X holds the row's vertical offset, taken from the
                ''' previous row's TextHeight. UpperBound holds the horizontal pixel position inside
                ''' the row. Each node spans one slot for every data node beneath it, and separator
                ''' lines are drawn between nodes.
                ''' </summary>
                Private Sub DrawGrouped(ByVal Draw As Forms.Drawing)
                    Dim X As Integer, UpperBound As Integer, Counter As Integer
                    Dim StartPos As Point
                    Dim WidthBetweens As Integer
                    Dim Direction As LevelDrawingDirection
                    Dim NodesByLevel() As Integer
                    Dim MaxWidth As Integer
                    Dim TextWidth As Integer
                    Dim TextHeight As Integer = 0
                    Dim Text As String
                    Dim LinesCount As Integer
                    Dim LastYCoord As Integer = 0
                    Dim Font As Font = m_Axes.m_Chart.m_Font
                    Dim StringFormat As New StringFormat(StringFormatFlags.FitBlackBox)

                    Counter = 0
                    For i As Integer = m_Nodes.MaxLevel To 1 Step -1
                        NodesByLevel = m_Nodes.GetIndices(i)
                        MaxWidth = MaxTextWidth(i)
                        Direction = DrawingDirection(i)
                        X = LastYCoord
                        UpperBound = 0
                        For j As Integer = 0 To NodesByLevel.GetUpperBound(0)
                            Counter = NodesByLevel(j)
                            Text = m_Nodes.Item(Counter).m_FormattedValue.Trim
                            TextWidth = CInt(Draw.GetTextWidth(Text))
                            ' A node with 3 data nodes beneath it, on a 70-pixel slot, spans 210
                            ' pixels.
                            WidthBetweens = m_WidthBetween * m_Nodes.DataNodesCount(NodesByLevel(j))
                            LinesCount = 1
                            If Text <> "" AndAlso Direction = LevelDrawingDirection.TwoLines Then
                                Dim CharsFitted As Integer = 0
                                ' Asks GDI+ how many lines the text needs inside a box a quarter
                                ' of the text width narrower than the span, but at least 1 pixel
                                ' wide. GetStartPos then uses that line count for centring.
                                Draw.GetGraphics().MeasureString(Text, Font, New SizeF(System.Math.Max(WidthBetweens - CInt(TextWidth / 2 / 2), 1), Size.Height), StringFormat, CharsFitted, LinesCount)
                            End If
                            StartPos = GetStartPos(Pos.X + UpperBound, WidthBetweens, TextWidth, Direction = LevelDrawingDirection.Vertical, LinesCount)
                            Select Case Direction
                                Case LevelDrawingDirection.Horizontal
                                    Draw.DrawString(
                                        StartPos.X, StartPos.Y + X + StepSize, Text)
                                    TextHeight = Font.Height + X + StepSize

                                Case LevelDrawingDirection.TwoLines
                                    Dim P As New Point(StartPos.X, StartPos.Y + X + StepSize)

                                    ' The rectangle's width is whatever remains of the node's span
                                    ' to the right of the text start, so wrapping stays inside the
                                    ' node.
                                    Draw.DrawString(P, Text, New Rectangle(P.X, P.Y, WidthBetweens - (P.X - (Pos.X + UpperBound)), 2 * Font.Height))
                                    TextHeight = 2 * Font.Height + X + StepSize

                                Case LevelDrawingDirection.Vertical
                                    ' Rotated text is moved left by half a font height and pushed
                                    ' down by the difference between the widest label of the level
                                    ' and its own width, so all labels in the row end on the same
                                    ' baseline.
                                    DrawRotate(Draw, Text, 90, StartPos.X - CInt(Font.Height / 2), StartPos.Y + MaxWidth + X - TextWidth)
                                    TextHeight = MaxWidth + X + StepSize

                            End Select
                            ' The left border is drawn once, at the first node of level 1. Level 1
                            ' is drawn last, so TextHeight at that point covers every row.
                            If i = 1 AndAlso j = 0 Then
                                Draw.DrawLine(Pos.X, Pos.Y, Pos.X, Pos.Y + TextHeight)
                            End If
                            ' Adds the same padding as DrawLinear so separators line up with the
                            ' slot edges.
                            WidthBetweens += GetBorderOffset(j, NodesByLevel.GetUpperBound(0), 0)
                            ' For levels above 1 the last node gets no closing separator. Level 1
                            ' draws one after every node, including the last.
                            If j = NodesByLevel.GetUpperBound(0) AndAlso i > 1 Then

                            Else
                                Draw.DrawLine(CInt(Pos.X + UpperBound + WidthBetweens), Pos.Y, CInt(Pos.X + UpperBound + WidthBetweens), CInt(Pos.Y + TextHeight))
                            End If
                            UpperBound += WidthBetweens
                        Next
                        LastYCoord = TextHeight
                    Next
                    StringFormat.Dispose()
                End Sub

                ''' <summary>
                ''' Draws m_Steps + 1 ticks, one slot apart, with border padding after the first and
                ''' the next-to-last tick. Then it places the level-1 labels. If the widest label
                ''' fits in a slot, each label is centred under its slot below the ticks. Otherwise
                ''' every label is drawn rotated 45 degrees from its slot position.
                ''' </summary>
                Private Sub DrawLinear(ByVal Draw As Forms.Drawing)
                    Dim X As Integer, MaxWidth As Integer
                    Dim WidthBetweens As Integer
                    Dim StartPos As Point
                    Dim TextWidth As Integer, UpperBound As Integer
                    Dim NodesByLevel() As Integer
                    Dim Text As String

                    X = Pos.X
                    For i As Decimal = 0 To m_Steps
                        Draw.DrawLine(X, Pos.Y, X, Pos.Y + StepSize)
                        X += m_WidthBetween
                        X += GetBorderOffset(CInt(i), CInt(m_Steps), 1)
                    Next
                    ' The count includes the root node at index 0, so this test is True even when
                    ' no data nodes exist.
                    If m_Nodes.Count > 0 Then
                        WidthBetweens = m_WidthBetween
                        MaxWidth = MaxTextWidth(1)
                        UpperBound = 0
                        NodesByLevel = m_Nodes.GetIndices(1)
                        For j As Integer = 0 To NodesByLevel.GetUpperBound(0)
                            Text = m_Nodes.Item(NodesByLevel(j)).m_FormattedValue.Trim
                            TextWidth = CInt(Draw.GetTextWidth(Text))

                            StartPos = New Point(Pos.X + UpperBound, Pos.Y)
                            If MaxWidth <= m_WidthBetween Then
                                StartPos.X -= CInt(TextWidth / 2)
                                StartPos.Y += StepSize
                            End If
                            If m_Axes.m_IsBarStyle Then
                                StartPos.X += CInt(m_WidthBetween / 2)
                            End If
                            If MaxWidth > m_WidthBetween Then
                                DrawRotate(Draw, Text, 45, StartPos.X, StartPos.Y)
                            Else
                                Draw.DrawString(StartPos.X, StartPos.Y, Text)
                            End If
                            UpperBound += WidthBetweens
                            UpperBound += GetBorderOffset(j, NodesByLevel.GetUpperBound(0), 0)
                        Next
                    End If
                End Sub

                ''' <summary>
                ''' Draws vertical lines from the axis line up to the Y axis's top. In bar style
                ''' there is one line per category, from m_MinCalculated to m_MaxCalculated (7 lines
                ''' for 7 categories); otherwise there are m_Steps + 1 lines. Without major
                ''' gridlines, or before Calculate has set a spacing, only the left and right edges
                ''' are drawn.
                ''' </summary>
                Friend Sub DrawGridlines(ByVal Draw As Forms.Drawing)
                    Draw.Pen = m_Axes.m_GridlinesPen

                    Dim X As Integer = Pos.X
                    Dim YEnd As Integer = m_Axes.m_Y.Pos.Y

                    If m_ShowMajorGridlines AndAlso m_WidthBetween > 0 Then
                        If m_Axes.m_IsBarStyle Then
                            For i As Decimal = m_MinCalculated To m_MaxCalculated
                                Draw.DrawLine(X, Pos.Y, X, YEnd)
                                X += m_WidthBetween
                            Next
                        Else
                            For i As Decimal = 0 To m_Steps
                                Draw.DrawLine(X, Pos.Y, X, YEnd)
                                X += m_WidthBetween
                            Next
                        End If
                    Else
                        Draw.DrawLine(X, Pos.Y, X, YEnd)
                        Draw.DrawLine(X + Size.Width, Pos.Y, X + Size.Width, YEnd)
                    End If
                End Sub

                ''' <summary>
                ''' Draws text rotated by Grad degrees so that the end of the string lands at
                ''' (XCoord, YCoord + StepSize). L and H are the horizontal and vertical extent of
                ''' the rotated text. Rotating by -Grad turns it counter-clockwise on screen, where
                ''' y grows downward. With 45 degrees and a 100-pixel string, L = H = 71; with 90
                ''' degrees, L is 0 and the text reads upward.
                ''' </summary>
                Private Sub DrawRotate(ByVal Draw As Forms.Drawing, ByVal Value As String, ByVal Grad As Integer, ByVal XCoord As Integer, ByVal YCoord As Integer)
                    Dim L As Integer
                    Dim H As Integer
                    Dim rad As Double
                    Dim Width As Single

                    rad = Grad * (System.Math.PI / 180)
                    Width = Draw.GetTextWidth(Value)
                    L = CInt(Math.Cos(rad) * Width)
                    H = CInt(Math.Sin(rad) * Width)
                    Try
                        Draw.GetGraphics().TextRenderingHint = System.Drawing.Text.TextRenderingHint.AntiAlias

                        Draw.GetGraphics().TranslateTransform(XCoord - L, YCoord + H + StepSize)
                        Draw.GetGraphics().RotateTransform(-Grad)
                        Draw.DrawString(0, 0, Value)
                        ' ResetTransform clears every transform on the Graphics, including any
                        ' that was set before this call.
                        Draw.GetGraphics().ResetTransform()
                    Finally
                        ' The text hint is set back to SystemDefault, not to the value it had
                        ' before this method ran.
                        Draw.GetGraphics().TextRenderingHint = System.Drawing.Text.TextRenderingHint.SystemDefault

                    End Try
                End Sub

                ''' <summary>
                ''' Skipped when the axis is hidden or when Calculate gave a zero slot width, for
                ''' example because the width is smaller than the step count. More than one node
                ''' level selects the grouped layout.
                ''' </summary>
                Friend Sub Draw(ByVal Draw As Forms.Drawing)
                    If m_Visible AndAlso m_WidthBetween <> 0 Then
                        Draw.DrawLine(Pos.X, Pos.Y, Pos.X + Size.Width, Pos.Y)
                        If m_Nodes.MaxLevel > 1 Then
                            DrawGrouped(Draw)
                        Else
                            DrawLinear(Draw)
                        End If
                    End If
                End Sub

                ''' <summary>
                ''' These values are written to the stream as Int32 by WriteToStream, so existing
                ''' numbers must keep their meaning.
                ''' </summary>
                Public Enum Type
                    Normal = 1
                    Day = 2
                    Week = 3
                    Month = 4
                    Year = 5
                    WorkWeek = 6
                End Enum

            End Class

            ''' <summary>
            ''' Value axis. SetSteps finds the data range and may scale it by powers of ten through
            ''' m_Factor. Calculate chooses a step divisor so the labels fit the height, rounds the
            ''' range outward to multiples of it, and places the zero line. Drawing then walks out
            ''' from that zero line in both directions.
            ''' </summary>
            Public Class Y
                Inherits Axis

                Friend m_IsAutomatic As Boolean = True
                Friend m_IsAutoFrom0 As Boolean = True

                ''' <summary>
                ''' m_StepDivisor is the value distance between labelled lines, in scaled units.
                ''' m_NullPointHeight is the pixel height of the zero line above the bottom.
                ''' m_Factor is the power of ten applied to the data by SetRange. m_MaxTextWidth is
                ''' the width of the wider of the rounded maximum and minimum labels.
                ''' </summary>
                Private m_StepDivisor As Decimal = 0
                Private m_NullPointHeight As Integer = 0
                Private m_Factor As Integer = 1
                Private m_MaxTextWidth As Integer = 0

                Public Sub New(ByVal Axes As ChartAxes)
                    MyBase.New(Axes)
                    m_ShowMajorGridlines = True
                End Sub

                ''' <summary>
                ''' Total plot height: steps divided into divisor units, times pixels per unit. 90
                ''' steps with divisor 10 and 33 pixels per unit give 297.
                ''' </summary>
                Friend Function GetHeight() As Integer
                    Return CInt(m_Steps / m_StepDivisor * m_WidthBetween)
                End Function

                ''' <summary>
                ''' Scales a raw data value by m_Factor, converts it to pixels at m_WidthBetween per
                ''' divisor unit, then subtracts the zero-line offset. With factor 10, value 0.25,
                ''' divisor 1 and 40 pixels per unit, the result is 100 minus NullPointHeight.
                ''' </summary>
                Friend Function GetHeight(ByVal Value As Decimal) As Integer
                    Return CInt(Value * m_Factor * (m_WidthBetween / m_StepDivisor)) - m_NullPointHeight
                End Function

                Friend ReadOnly Property NullPointHeight() As Integer
                    Get
                        Return m_NullPointHeight
                    End Get
                End Property

                ''' <summary>
                ''' Places the zero line. When the whole range is negative it sits at the top (the
                ''' full height); when the whole range is above zero it sits at the bottom (0);
                ''' otherwise it is the minimum's distance below zero. A range of -20 to 80 with
                ''' divisor 20 and 30 pixels per unit gives 20 / 20 * 30 = 30 pixels.
                ''' </summary>
                Private Function GetNullPointHeight() As Integer
                    If m_MaxCalculated < 0 Then
                        Return CInt(-(m_MinCalculated - m_MaxCalculated) / m_StepDivisor * m_WidthBetween)
                    Else
                        If m_MinCalculated > 0 Then
                            Return 0
                        Else
                            Return CInt(-m_MinCalculated / m_StepDivisor * m_WidthBetween)
                        End If
                    End If
                End Function

                Private Function Ceiling() As Decimal
                    Return ToNextValue(m_Max, False)
                End Function

                Private Function Floor() As Decimal
                    Return ToNextValue(m_Min, True)
                End Function

                ''' <summary>
                ''' Rounds Value to a whole number with banker's rounding, then moves it outward to
                ''' a multiple of m_StepDivisor. Ceiling of 37 with divisor 10 steps 30 then 40 and
                ''' returns 40; Floor gives 30, and Floor of -37 gives -40. A value that is already
                ''' a multiple moves one full divisor further out (40 becomes 50 as a ceiling), and
                ''' 0 stays 0. An overflow returns 0.
                ''' </summary>
                Private Function ToNextValue(ByVal Value As Decimal, ByVal Floor As Boolean) As Decimal
                    Dim DecPart As Decimal
                    Dim NextValue As Decimal

                    Try
                        DecPart = Decimal.Round(Value, 0)
                        If DecPart = 0 Then Return DecPart
                        ' Decimal.ToInt32 drops the fraction, so Digit starts at the multiple
                        ' nearest zero, 3 for 37 / 10; the sign is put back below for negative
                        ' values.
                        Dim Digit As Integer = Decimal.ToInt32(Math.Abs(Decimal.ToInt32(DecPart / m_StepDivisor)))
                        NextValue = DecPart
                        If NextValue Mod m_StepDivisor <> 0 Then
                            If Floor = True Then
                                If DecPart < 0 Then Digit = -Digit
                                Do While NextValue >= DecPart
                                    NextValue = m_StepDivisor * Digit
                                    If DecPart < 0 Then
                                        Digit -= 1
                                    Else
                                        Digit += 1
                                    End If
                                Loop
                                Return NextValue
                            Else
                                If DecPart < 0 Then Digit = -Digit
                                Do While NextValue <= DecPart
                                    NextValue = m_StepDivisor * Digit
                                    If DecPart < 0 Then
                                        Digit -= 1
                                    Else
                                        Digit += 1
                                    End If
                                Loop
                                Return NextValue
                            End If
                        Else
                            If Floor = True Then
                                DecPart -= m_StepDivisor
                            Else
                                DecPart += m_StepDivisor
                            End If
                            Return DecPart
                        End If
                    Catch ex As System.OverflowException
                        Return 0
                    End Try
                End Function

                ''' <summary>
                ''' Measures the rounded maximum and minimum, which are the scaled values, in the
                ''' chart font and keeps the wider one; m_Axes.m_Y is this same instance. Any
                ''' failure leaves 0.
                ''' </summary>
                Private Sub SetMaxTextWidth()
                    Dim G1 As Integer, G2 As Integer
                    Dim Graphics As Graphics = Nothing

                    Try
                        Graphics = m_Axes.m_Chart.Container.CreateGraphics()
                        G1 = CInt(Graphics.MeasureString(Decimal.Round(m_Axes.m_Y.Max, 0).ToString.Trim, m_Axes.m_Chart.m_Font).Width)
                        G2 = CInt(Graphics.MeasureString(Decimal.Round(m_Axes.m_Y.Min, 0).ToString.Trim, m_Axes.m_Chart.m_Font).Width)
                        m_MaxTextWidth = System.Math.Max(G1, G2)
                    Catch ex As Exception
                        m_MaxTextWidth = 0
                    Finally
                        If Not Graphics Is Nothing Then Graphics.Dispose()
                    End Try
                End Sub

                Friend ReadOnly Property MaxEntryWidth() As Integer
                    Get
                        Return m_MaxTextWidth
                    End Get
                End Property

                ''' <summary>
                ''' Per X position, adds up the non-negative values of every data row;
                ''' Decimal.MinValue marks a missing value. Because the sum starts at 0, the larger
                ''' of it and the best negative is the sum: rows 3, 5 and -2 give 8. The largest
                ''' result over all positions can raise m_Max but never lower it.
                ''' </summary>
                Private Sub SetStackedMax(ByVal Serie As ChartSeries.Serie)
                    Dim MaxStackedValue As Decimal = Decimal.MinValue
                    Dim stackedValue As Decimal
                    Dim XNode As Chart.Nodes.Node

                    For i As Integer = 0 To m_Axes.m_X.Count - 1
                        XNode = m_Axes.m_X.Item(i)
                        stackedValue = 0
                        Dim negatvalue As Decimal = Decimal.MinValue
                        For j As Integer = 0 To Serie.m_Datarows.Count - 1
                            If i < Serie.m_Datarows(j).Count AndAlso Serie.m_Datarows(j)(XNode.Key) <> Decimal.MinValue Then
                                If Serie.m_Datarows(j)(XNode.Key) < 0 Then
                                    negatvalue = Math.Max(Serie.m_Datarows(j)(XNode.Key), negatvalue)
                                Else
                                    stackedValue += Serie.m_Datarows(j)(XNode.Key)
                                End If
                            End If
                        Next
                        stackedValue = Math.Max(negatvalue, stackedValue)
                        MaxStackedValue = System.Math.Max(MaxStackedValue, stackedValue)
                    Next
                    m_Max = System.Math.Max(MaxStackedValue, m_Max)
                End Sub

                ''' <summary>
                ''' Per X position, adds up the negative values and takes the smaller of that sum
                ''' and the smallest non-negative value. Since the negative sum starts at 0, the
                ''' result is never above 0: rows 3, 5, -2 and -4 give -6, and rows 3 and 5 give 0.
                ''' The smallest result can only lower m_Min.
                ''' </summary>
                Private Sub SetStackedMin(ByVal Serie As ChartSeries.Serie)
                    Dim MinStackedValue As Decimal = Decimal.MaxValue
                    Dim stackedValue As Decimal
                    Dim XNode As Chart.Nodes.Node

                    For i As Integer = 0 To m_Axes.m_X.Count - 1
                        XNode = m_Axes.m_X.Item(i)
                        stackedValue = Decimal.MaxValue
                        Dim negativStackedValue As Decimal = 0
                        For j As Integer = 0 To Serie.m_Datarows.Count - 1
                            If i < Serie.m_Datarows(j).Count AndAlso Serie.m_Datarows(j)(XNode.Key) <> Decimal.MinValue Then
                                If Serie.m_Datarows(j)(XNode.Key) < 0 Then
                                    negativStackedValue += Serie.m_Datarows(j)(XNode.Key)
                                Else
                                    stackedValue = Math.Min(Serie.m_Datarows(j)(XNode.Key), stackedValue)
                                End If
                            End If
                        Next
                        stackedValue = Math.Min(negativStackedValue, stackedValue)
                        MinStackedValue = System.Math.Min(MinStackedValue, stackedValue)
                    Next

                    m_Min = System.Math.Min(MinStackedValue, m_Min)
                End Sub

                ''' <summary>
                ''' Starts from inverted sentinels so the first value found sets both ends. A single
                ''' value from one series with one row spans from 0 to that value, on the side of
                ''' its sign. Otherwise every enabled series with data is merged. A series without
                ''' rows sets the range to 0..1 instead of merging. Stacked bars use the stacked
                ''' helpers, and all other series use each row's own maximum and minimum.
                ''' </summary>
                Private Sub SetRange()
                    Dim Serie As ChartSeries.Serie
                    Dim Value As Decimal, XNode As Chart.Nodes.Node

                    m_Max = Decimal.MinValue
                    m_Min = Decimal.MaxValue
                    If m_Axes.m_Series.Count = 1 AndAlso m_Axes.m_Series.Item(0).m_Datarows.Count = 1 AndAlso m_Axes.m_Series.Item(0).m_Datarows(0).Count = 1 Then
                        Serie = m_Axes.m_Series.Item(0)
                        If Serie.HasData AndAlso Serie.m_Enabled Then
                            XNode = m_Axes.m_X.Item(0)
                            Value = Serie.m_Datarows(0)(XNode.Key)
                            If Value < 0 Then
                                m_Min = Value
                                m_Max = 0
                            Else
                                m_Max = Value
                                m_Min = 0
                            End If
                        End If
                    Else
                        For i As Integer = 0 To m_Axes.m_Series.Count - 1
                            Serie = m_Axes.m_Series.Item(i)
                            If Serie.HasData AndAlso Serie.m_Enabled Then

                                If Serie.m_Datarows.Count <= 0 Then
                                    m_Max = 1
                                    m_Min = 0
                                ElseIf Serie.RenderHint.Renderer.m_Type = ChartRenderer.Type.StackedBar Then
                                    SetStackedMax(m_Axes.m_Series.Item(i))
                                    SetStackedMin(m_Axes.m_Series.Item(i))
                                Else
                                    For j As Integer = 0 To Serie.m_Datarows.Count - 1
                                        With Serie.m_Datarows(j)
                                            m_Max = CDec(Math.Max(.MaxValue, m_Max))
                                            m_Min = CDec(Math.Min(.MinValue, m_Min))
                                        End With
                                    Next
                                End If
                            End If
                        Next
                    End If
                    ' Sentinels that no series replaced turn into the default range 0 to 1.
                    If m_Min = Decimal.MaxValue Then m_Min = 0
                    If m_Max = Decimal.MinValue Then m_Max = 1


                    ' A range narrower than 1 is multiplied by 10 until it reaches 1, and the
                    ' power is kept in m_Factor so that GetHeight and the labels can undo it. For
                    ' 0.02 to 0.05 the range 0.03 becomes 0.3 and then 3, leaving 2 to 5 with
                    ' factor 100.
                    Dim Rest As Decimal
                    Dim HefgesatzKorrektur As Integer = 1
                    Rest = m_Max - m_Min
                    Do While Rest > 0 AndAlso Rest < 1
                        HefgesatzKorrektur *= 10
                        m_Max *= 10
                        m_Min *= 10
                        Rest = m_Max - m_Min
                    Loop

                    m_Factor = HefgesatzKorrektur

                End Sub

                ''' <summary>
                ''' After SetRange, automatic mode with m_IsAutoFrom0 extends a one-sided range to
                ''' zero: 20..80 becomes 0..80 and -80..-20 becomes -80..0. Manual mode replaces the
                ''' range with the entered values as they are. A 0..0 range becomes 0..1, and the
                ''' step count stays at least 1.
                ''' </summary>
                Friend Sub SetSteps()

                    SetRange()

                    If m_IsAutomatic Then
                        If m_IsAutoFrom0 Then
                            If m_Max >= 0 AndAlso m_Min > 0 Then
                                m_Min = 0
                            ElseIf m_Max < 0 AndAlso m_Min < 0 Then
                                m_Max = 0
                            End If
                        End If
                    Else
                        m_Min = m_MinEntered
                        m_Max = m_MaxEntered
                    End If
                    If m_Max = 0 AndAlso m_Min = 0 Then m_Max = 1
                    m_Steps = m_Max - m_Min
                    m_OriginalSteps = m_Steps
                    If m_Steps <= 0 Then m_Steps = 1

                    SetMaxTextWidth()
                End Sub

                ''' <summary>
                ''' Picks the divisor and a first pixel spacing. In automatic mode it then rounds
                ''' the range outward and recomputes the spacing for the wider range. For data 0..80
                ''' on a 300-pixel axis whose font is 13 high, the divisor is 10, the range becomes
                ''' 0..90 and the spacing is Floor(300 / 9) = 33. Manual mode draws the entered
                ''' range. The zero line is set last because it needs the final spacing.
                ''' </summary>
                Friend Sub Calculate()
                    Dim Diff1 As Decimal

                    m_StepDivisor = GetDivisor()
                    m_WidthBetween = CInt(System.Math.Floor(Me.Size.Height / (m_Steps / m_StepDivisor)))
                    If m_IsAutomatic Then
                        m_MaxCalculated = Ceiling()
                        m_MinCalculated = Floor()
                        Diff1 = m_MaxCalculated - m_MinCalculated
                        If Diff1 <= 0 Then
                            m_Steps = 1
                        Else
                            m_Steps = Diff1
                        End If
                        If m_StepDivisor = 0 Then m_StepDivisor = 1
                        m_WidthBetween = CInt(System.Math.Floor(Me.Size.Height / (m_Steps / m_StepDivisor)))
                    Else
                        m_MaxCalculated = m_MaxEntered
                        m_MinCalculated = m_MinEntered
                    End If
                    m_NullPointHeight = GetNullPointHeight()
                End Sub

                ''' <summary>
                ''' Estimates how many labels fit: the height divided by font height plus 20,
                ''' rounded up, and at least 1. The divisor then grows through 10, 50, 100, 500,
                ''' 1000 and so on until the original steps divided by it, with banker's rounding,
                ''' fit. With 300 pixels and font height 13, 10 labels fit, so 80 steps take divisor
                ''' 10. A step count that already fits keeps divisor 1.
                ''' </summary>
                Private Function GetDivisor() As Decimal
                    Dim Divisor As Decimal
                    Dim Remaining As Integer
                    Dim IntSize As Integer
                    Dim Fact As Integer, Fact2 As Integer
                    Dim Div1 As Decimal
                    Dim Counter As Decimal
                    Dim Steps As Decimal = m_OriginalSteps

                    IntSize = Me.Size.Height
                    Fact = m_Axes.m_Chart.m_Font.Height + 20
                    Fact2 = IntSize Mod Fact
                    Remaining = IntSize \ Fact
                    If Fact2 <> 0 Then Remaining += 1
                    If Remaining <= 0 Then Remaining = 1

                    Divisor = 1
                    Div1 = 10
                    Counter = 1
                    Do While Steps > Remaining
                        Steps = Decimal.Round(m_OriginalSteps / Div1, 0)
                        Divisor = Div1
                        If Counter Mod 2 = 0 Then
                            Div1 *= 2
                        Else
                            Div1 *= 5
                        End If
                        Counter += 1
                    Loop

                    If Divisor = 0 Then Divisor = 1
                    Return Divisor
                End Function

                Friend ReadOnly Property StepDivisor() As Decimal
                    Get
                        Return m_StepDivisor
                    End Get
                End Property

                ''' <summary>
                ''' Moves Start to a gridline multiple in the region's direction. StepDiv carries
                ''' the sign, while pixels always use the positive m_StepDivisor. Dist is corrected
                ''' by the pixels between the old and the new start. With divisor 10 and 30 pixels:
                ''' 5 goes up to 10 and adds 15; 25 goes down to 20 and adds -15; -5 goes to -10 and
                ''' -25 to -20 in the same way. A start of 0 or exactly one step is left as it is.
                ''' </summary>
                Private Function FindStart(ByVal Start As Decimal, ByVal StepDiv As Decimal, ByRef Dist As Integer) As Decimal
                    If Start > 0 Then
                        If Start < StepDiv Then
                            Dist += m_WidthBetween - CInt(Start / m_StepDivisor * m_WidthBetween)
                            Start = StepDiv
                        ElseIf Start > StepDiv Then
                            Dim NextStart As Decimal = Start - (Start Mod StepDiv)
                            Try
                                Dist += CInt(((NextStart - Start) / m_StepDivisor * m_WidthBetween))
                            Catch
                            End Try
                            Start = NextStart
                        End If
                    ElseIf Start < 0 Then
                        If Start > StepDiv Then
                            Dist += (m_WidthBetween - CInt(-Start / m_StepDivisor * m_WidthBetween))
                            Start = StepDiv
                        ElseIf Start < StepDiv Then
                            Dim NextStart As Decimal = CDec(Start - (Start Mod StepDiv))
                            Dim Diff As Decimal = -(NextStart - Start)
                            Dist += CInt(Diff / m_StepDivisor * m_WidthBetween)
                            Start = NextStart
                        End If
                    End If
                    Return Start
                End Function

                ''' <summary>
                ''' Measures from the bottom of its own area (Pos.Y + Size.Height), and the zero
                ''' line sits NullPointHeight above it. An all-negative range is walked downward
                ''' from the maximum, a mixed range from zero in both directions, and an
                ''' all-positive range upward from the minimum. Without major gridlines, or before
                ''' Calculate, only the bottom and top edges are drawn.
                ''' </summary>
                Friend Sub DrawGridlines(ByVal Draw As Forms.Drawing)
                    Dim XEndB As Integer
                    Dim PStart As Point

                    XEndB = Pos.Y + Size.Height
                    PStart = New Point(0, 0)

                    PStart.X = m_Axes.m_X.Pos.X
                    PStart.Y = XEndB - m_NullPointHeight
                    If m_ShowMajorGridlines AndAlso m_WidthBetween > 0 Then
                        If m_MinCalculated <= 0 Then Draw.DrawLine(PStart.X, PStart.Y, PStart.X + m_Axes.m_X.Size.Width, PStart.Y)
                        Draw.DrawLine(PStart.X, XEndB, PStart.X, Pos.Y)
                        If m_MinCalculated < 0 Then
                            If m_MaxCalculated < 0 Then
                                DrawRegionGridlines(Draw, PStart, m_MaxCalculated, m_MinCalculated, True)
                            Else
                                DrawRegionGridlines(Draw, PStart, 0, m_MinCalculated, True)
                                DrawRegionGridlines(Draw, PStart, 0, m_MaxCalculated, False)
                            End If
                        Else
                            DrawRegionGridlines(Draw, PStart, m_MinCalculated, m_MaxCalculated, False)
                        End If
                    Else
                        Draw.DrawLine(PStart.X, XEndB, PStart.X + m_Axes.m_X.Size.Width, XEndB)
                        Draw.DrawLine(PStart.X, Pos.Y, PStart.X + m_Axes.m_X.Size.Width, Pos.Y)
                    End If
                End Sub

                ''' <summary>
                ''' Interval flips the direction: positive regions move up from the zero line and
                ''' negative regions move down, one divisor and one m_WidthBetween per line. Walking
                ''' 0 to 90 with divisor 10 at 33 pixels draws 10 lines, up to 297 pixels above
                ''' zero.
                ''' </summary>
                Private Sub DrawRegionGridlines(ByRef Draw As Forms.Drawing, ByVal PStart As Point, ByVal Start As Decimal, ByVal [End] As Decimal, ByVal NegativRegion As Boolean)
                    Dim Interval As Integer = 1
                    Dim Curr As Decimal, X As Integer, Dist As Integer

                    If NegativRegion Then Interval = -1
                    Dist = 0
                    Start = FindStart(Start, Interval * m_StepDivisor, Dist)
                    X = 0

                    For Curr = Start To [End] Step Interval * m_StepDivisor
                        X = PStart.Y - Interval * Dist
                        Draw.DrawLine(PStart.X, X, PStart.X + m_Axes.m_X.Size.Width, X)
                        Dist += m_WidthBetween
                    Next
                End Sub

                ''' <summary>
                ''' Measures from the X axis line instead of its own area. It draws the optional
                ''' caption at the top-left, the zero line when the range reaches zero or below, and
                ''' the vertical axis, which stops one font height plus 10 pixels below the caption
                ''' when there is one. Then the same region walk as DrawGridlines places ticks and
                ''' labels.
                ''' </summary>
                Friend Sub Draw(ByVal Draw As Forms.Drawing)
                    Dim XEndB As Integer, XEndT As Integer

                    If m_Visible AndAlso m_WidthBetween <> 0 Then
                        If m_Caption <> "" Then Draw.DrawString(Pos.X, Pos.Y, m_Caption)
                        XEndT = m_Axes.m_X.Pos.Y
                        XEndB = XEndT - m_NullPointHeight

                        Dim PStart As New Point(0, 0)
                        PStart.X = m_Axes.m_X.Pos.X
                        PStart.Y = XEndB
                        If m_MinCalculated <= 0 Then Draw.DrawLine(PStart.X, PStart.Y, PStart.X + m_Axes.m_X.Size.Width, PStart.Y)
                        If m_Caption = "" Then
                            Draw.DrawLine(PStart.X, XEndT, PStart.X, Pos.Y)
                        Else
                            Draw.DrawLine(PStart.X, XEndT, PStart.X, Pos.Y + Draw.Font.Height + 10)
                        End If

                        If m_MinCalculated < 0 Then
                            If m_MaxCalculated < 0 Then
                                DrawRegion(Draw, PStart, m_MaxCalculated, m_MinCalculated, True)
                            Else
                                DrawRegion(Draw, PStart, 0, m_MinCalculated, True)
                                DrawRegion(Draw, PStart, 0, m_MaxCalculated, False)
                            End If
                        Else
                            DrawRegion(Draw, PStart, m_MinCalculated, m_MaxCalculated, False)
                        End If
                    End If
                End Sub

                ''' <summary>
                ''' For each multiple of the divisor, draws a tick to the left of the axis and a
                ''' label right-aligned against the tick and centred on it vertically.
                ''' </summary>
                Private Sub DrawRegion(ByRef Draw As Forms.Drawing, ByVal PStart As Point, ByVal Start As Decimal, ByVal [End] As Decimal, ByVal NegativRegion As Boolean)
                    Dim Interval As Integer = 1
                    Dim Curr As Decimal, Text As String
                    Dim Dist As Integer = 0

                    If NegativRegion Then Interval = -1
                    Start = FindStart(Start, Interval * m_StepDivisor, Dist)
                    For Curr = Start To [End] Step Interval * m_StepDivisor
                        Dim Y As Integer = PStart.Y - Interval * Dist
                        Draw.DrawLine(PStart.X, Y, PStart.X - StepSize, Y)
                        ' Divides the scaled value by m_Factor to show the original number, with
                        ' one more decimal place for each power of ten. With factor 100, 250 is
                        ' shown as 2.5; with factor 1, one decimal place is allowed.
                        Text = CStr(Decimal.Round(Curr / m_Factor, 1 + CInt(Math.Log10(m_Factor))))
                        ' Despite its name, TextWidth holds the label's left x: the axis x minus
                        ' the tick length minus the text width.
                        Dim TextWidth As Integer = PStart.X - (StepSize + CInt(Draw.GetTextWidth(Text)))
                        Draw.DrawString(TextWidth, Y - CInt(Draw.Font.Height / 2), Text)
                        Dist += m_WidthBetween
                    Next
                End Sub

            End Class

        End Class

    End Class

End Namespace
