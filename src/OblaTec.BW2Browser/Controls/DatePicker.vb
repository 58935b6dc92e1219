' Month calendar control that tiles as many month panels as fit its size, draws days, weekday
' initials and week numbers, and keeps a day, week or dragged-span selection. Mouse down sets the
' anchor through SelectSpan and SelectWeek, mouse move widens spans, and mouse up scrolls, reloads
' or raises the selection event via ChangeSelection. Each rule holds a SQL statement and date
' columns; SetItems queries each rule for the visible range and marks matching days with a brush
' or a font style. The layout stream and user settings persist rules and selection, and popup mode
' shows one month with Clear and Today buttons.
Imports System
Imports System.Collections
Imports System.Data
Imports System.Drawing
Imports System.IO
Imports System.ComponentModel
Imports System.Web
Imports System.Windows
Imports System.Windows.Input
Imports System.Drawing.Drawing2D
Imports System.Data.SqlTypes
Imports System.Collections.Generic
Imports OblaTec.BW2Global
Imports OblaTec.BW2Browser.Forms
Imports OblaTec.BW2Browser.Infos
Imports OblaTec.BW2Browser.Tools
Imports OblaTec.BW2Browser.Watcher
Imports OblaTec.BW2Browser.Requests
Imports OblaTec.BW2Browser.ControlDataProvider
Imports OblaTec.BW2Browser.BusinessObjects
Namespace Controls
''' <summary>
''' This class implements the DatePicker control.
''' </summary>
<Designercategory("DataControls")> _
Public Class DatePicker
    Inherits OblaTec.BW2Browser.Forms.Control
    Implements OblaTec.BW2Browser.Tools.IPopUpControl

#Region " Attributes "

    ''' <summary>
    ''' Raised on mouse up after a day is picked while a popup value was set, and by the Today
    ''' button; the date passed is the chosen day plus the time of day of the previous popup value.
    ''' </summary>
    Private Event PopUpClick As OblaTec.BW2Browser.Tools.IPopUpControl.OnPopUpClickEventHandler Implements OblaTec.BW2Browser.Tools.IPopUpControl.OnPopUpClick
    ''' <summary>
    ''' When True, OnRefreshData and UpdateBItem skip rebuilding the rule marks on the day cells.
    ''' </summary>
    Private m_IgnoreRefresh As Boolean = False
#Region " Related calendar "
    ''' <summary>
    ''' Name of the related control whose filter is added to rule queries; SetItems and UpdateBItem
    ''' do nothing while it is empty. It can be changed at run time through RelatedCalendarName,
    ''' while only the layout copy below is written to the layout stream.
    ''' </summary>
    Private m_RelatedCalendarName As String = ""
    Private m_RelatedCalendarNameFromLayout As String = ""
    ''' <summary>
    ''' Set as soon as OnSetLayoutStream runs. OnLayout reports the pending selection only after a
    ''' layout was loaded, and m_LayoutInitialised makes that happen once.
    ''' </summary>
    Private m_IsLayoutSet As Boolean = False
    Private m_LayoutInitialised As Boolean = False
#End Region


    'Constants
    Private m_FormatHeaderDate As String = ""

    'do not change!
    Private m_Font As System.Drawing.Font
    ''' <summary>
    ''' Shared drawing resources: fonts and brushes are created in the constructor and disposed in
    ''' OnDispose, while the pens come from the system Pens collection and are not disposed.
    ''' </summary>
    Private m_FontWeekOfYear As System.Drawing.Font
    Private m_PenLine As System.Drawing.Pen
    Private m_PenToday As System.Drawing.Pen
    Private m_PenButtonPressed As System.Drawing.Pen
    Private m_FontBrushNotActualMonth As System.Drawing.SolidBrush
    Private m_FontBrushActualMonth As System.Drawing.SolidBrush
    Private m_FontBrushWeekOfYear As System.Drawing.SolidBrush
    Private m_FontBrushSelected As System.Drawing.SolidBrush
    Private m_BrushSelected As System.Drawing.SolidBrush
    ''' <summary>
    ''' Layout metrics in pixels: an 18 px day cell, a 20 px header and a 149 × 151 panel. A panel
    ''' needs 18 (week column) + 7 × 18 = 144 px across and 20 + 18 (weekday row) + 6 × 18 = 146 px
    ''' down, which leaves a few pixels of margin in each direction.
    ''' </summary>
    Private Const m_DEFAULT_DAYSIZE As Integer = 18
    Private Const m_DEFAULT_HEADERHEIGHT As Integer = 20
    Private Const m_DEFAULT_DEWIDTH As Integer = 149
    Private Const m_DEFAULT_DEHEIGHT As Integer = 151
    Private m_DEFAULT_DAYBACKCOLOR As Color = Color.White
    Private Const m_DEFAULT_DAYBOLD As Boolean = False
    ''' <summary>
    ''' Arrow hit areas in control coordinates, set in OnResize and AddPopUp; the backward one sits
    ''' at the top-left corner and the forward one at the right end of the first row of panels.
    ''' </summary>
    Private m_ForwardIconRectangle As Rectangle
    Private m_BackwardIconRectangle As Rectangle
    Private m_ForwardIconKey As String
    Private m_BackwardIconKey As String

    Private Const m_DEFAULT_WEEKDAYCOUNT As Integer = 7

    ''' <summary>
    ''' Number of days a week selection covers. Every setter and the layout reader keep it in 1..7,
    ''' and the Timespan and Week defaults reset it to 7.
    ''' </summary>
    Private m_WeekDayCount As Integer = m_DEFAULT_WEEKDAYCOUNT
    ''' <summary>
    ''' Months between the first panel and m_ActualDate. Add builds the first panel from it,
    ''' AddFirst lowers it, and RemoveAt raises it when the first panel is dropped; it is saved in
    ''' user settings so the view reopens on the same months.
    ''' </summary>
    Private m_OffsetFromActualDay As Integer = 0
    ''' <summary>
    ''' First day of the month current at construction; panel months are derived from it plus
    ''' m_OffsetFromActualDay.
    ''' </summary>
    Private m_ActualDate As Date
    ''' <summary>
    ''' Day under the last mouse down. OnMouseMove orders it against the hovered day to form a span,
    ''' and ChangeSelection reports it as the clicked date.
    ''' </summary>
    Private m_MouseDownDate As Date
    ''' <summary>
    ''' Grid size in panels as computed by SetRectangles; OnRefresh uses it to size the outer
    ''' border.
    ''' </summary>
    Private m_TotalElementsInWidth As Integer = 0
    Private m_TotalElementsInHeight As Integer = 0

    ''' <summary>
    ''' Month panels in date order. Only the first panel holds leading days of the previous month
    ''' and only the last holds trailing days of the next, and the IsFirst and IsLast flags switch
    ''' those cells on.
    ''' </summary>
    Private m_DatePickerElements As ArrayList


#Region " Basic Attributes "
    Private WithEvents m_Application As Application
    Private m_DefaultBusinessObjectInfo As IBrowseable
    Private WithEvents m_Portal As Portal
#End Region


#Region " Customized rules to display items on the DatePicker "
    ''' <summary>
    ''' Rules list of the layout editor, bound in OnFillEditProperties; its add, remove and move
    ''' events keep m_Rules in the same order as the list.
    ''' </summary>
    Private WithEvents m_RulesList As OblaTec.BW2Browser.Tools.List
    ''' <summary>
    ''' Highlight rules, applied from last to first, so the rule at index 0 overwrites the style of
    ''' the others on days they share.
    ''' </summary>
    Friend m_Rules As Rules
#End Region


    ''' <summary>
    ''' Editor item while the layout editor is open; OnLeaveEditmode clears it.
    ''' </summary>
    Private m_EditItem As BusinessItem
    ''' <summary>
    ''' Set while the control itself writes editor properties, so OnEditPropertyChanged ignores
    ''' those echoed changes.
    ''' </summary>
    Private m_IgnoreChanges As Boolean = False
    Private m_SelectionChoice As DaySelection
    Private m_SelectionStartDate As Date
    Private m_SelectionEndDate As Date
    ''' <summary>
    ''' Marks a selection change that has not been reported yet. SelectSpan, SetSelection and
    ''' OnLoadUserSettings set it; ChangeSelection clears it when it raises the event. OnMouseMove
    ''' widens a span only while it is set, that is between mouse down and mouse up.
    ''' </summary>
    Private m_SelectionChanged As Boolean = False
    ''' <summary>
    ''' Upper bound for the selected span in days; SetSelectionInner and OnMouseMove both cut spans
    ''' to it.
    ''' </summary>
    Private m_SelectionMaxDaysCount As Integer = 31
    ''' <summary>
    ''' When True, OnLoadUserSettings restores the saved start and end dates instead of computing
    ''' defaults.
    ''' </summary>
    Private m_RememberSelection As Boolean = False
    ''' <summary>
    ''' Set when a click moved the view to another month. OnMouseUp then reloads data, and
    ''' SelectSpan skips its own repaint because that reload repaints.
    ''' </summary>
    Private m_JumpToLastNextMonth As Boolean = False
    ''' <summary>
    ''' Arrow clicks only set these flags on mouse down; the scroll itself happens on mouse up.
    ''' </summary>
    Private m_ShowLastMonth As Boolean = False
    Private m_ShowNextMonth As Boolean = False
    Private m_IsPopUp As Boolean = False
    ''' <summary>
    ''' Date last assigned through Value; its time of day is carried into the date raised by
    ''' PopUpClick.
    ''' </summary>
    Private m_PopUpValue As Date
    ''' <summary>
    ''' Armed by the Value setter. While it is set, a day click does not flag a selection change,
    ''' and the next mouse up raises PopUpClick instead.
    ''' </summary>
    Private m_PopUpClicked As Boolean = False
    ''' <summary>
    ''' Strip below the panel that holds the Clear and Today buttons. It stays empty unless IsPopUp
    ''' is on, and OnResize and OnRefresh add its height.
    ''' </summary>
    Private m_PopUpButtonRegionRect As Rectangle = Rectangle.Empty
    Private WithEvents m_PopUpButtonClear As OblaTec.BW2Browser.Controls.Button
    Private WithEvents m_PopUpButtonToday As OblaTec.BW2Browser.Controls.Button
#End Region
    ''' <summary>
    ''' Balloon titles, read once in the constructor.
    ''' </summary>
    Private m_txtTitleBW2Notification As String = ""
    Private m_txtTitleBW2StatementError As String = ""
    '-----------------------------------------------------------------------------------
    '- Initialize
    '-----------------------------------------------------------------------------------
    Public Sub New(ByVal Container As ControlContainer)
        MyBase.New(Container)
        Me.EditItemGUID = "3cfe1ef6-7d03-44ed-882e-6a03df862157"
        m_txtTitleBW2Notification = Me.GetCaptionByKey("BW2Notification")
        m_txtTitleBW2StatementError = Me.GetCaptionByKey("BW2StatementError")

        'do not change!
        m_Font = New System.Drawing.Font("Tahoma", 8, System.Drawing.FontStyle.Regular)
        m_FontWeekOfYear = New System.Drawing.Font("Tahoma", 7, System.Drawing.FontStyle.Regular)
        m_PenLine = Pens.DarkGray
        m_PenToday = Pens.Red
        m_PenButtonPressed = Pens.Black
        m_FontBrushNotActualMonth = New SolidBrush(Color.DarkGray)
        m_FontBrushActualMonth = New SolidBrush(Color.Black)
        m_FontBrushWeekOfYear = New SolidBrush(Color.DarkGray)
        m_FontBrushSelected = New System.Drawing.SolidBrush(System.Drawing.Color.White)
        m_BrushSelected = New System.Drawing.SolidBrush(Color.FromArgb(180, Color.LightGray))
        m_ForwardIconKey = "forward"
        m_BackwardIconKey = "backward"
        m_SelectionChoice = DaySelection.Week
        m_ActualDate = New Date(Today.Year, Today.Month, 1)
        m_MouseDownDate = Date.MinValue
        m_SelectionStartDate = Date.MinValue
        m_SelectionEndDate = Date.MinValue
        ' No panels are created here; OnResize adds them once the size is known.
        m_DatePickerElements = New ArrayList
        m_Rules = New Rules()


        m_Application = Me.Application
        m_Portal = m_Application.Portal
        ' Both buttons are created for every instance, but they get captions and positions only
        ' when IsPopUp is switched on.
        m_PopUpButtonClear = m_Application.Controls.CreateInstance("Button", Me)
        m_PopUpButtonToday = m_Application.Controls.CreateInstance("Button", Me)

    End Sub


    '-----------------------------------------------------------------------------------
    '- Make sure that all attributes are destroyed
    '-----------------------------------------------------------------------------------
    Protected Overrides Sub OnDispose()

        'do not change
        On Error Resume Next
        ' Errors are ignored so that one failing Dispose does not stop the rest of the cleanup.
        MyBase.OnDispose()
        m_Font.Dispose()
        m_FontWeekOfYear.Dispose()
        m_FontBrushNotActualMonth.Dispose()
        m_FontBrushActualMonth.Dispose()
        m_FontBrushWeekOfYear.Dispose()

        m_FontBrushSelected.Dispose()
        m_BrushSelected.Dispose()

        m_ActualDate = Date.MinValue
        m_MouseDownDate = Date.MinValue
        m_SelectionStartDate = Date.MinValue
        m_SelectionEndDate = Date.MinValue
        ' Each panel disposes the background brushes its days received from rules.
        For i As Integer = 0 To m_DatePickerElements.Count - 1
            DirectCast(m_DatePickerElements(i), Element).Dispose()
        Next
        m_DatePickerElements.Clear()
        m_DatePickerElements = Nothing
        Me.m_Rules.Clear()
        m_Rules = Nothing
        m_PopUpValue = Date.MinValue
        m_PopUpButtonClear.Dispose()
        m_PopUpButtonToday.Dispose()

    End Sub


    ''' <summary>
    ''' Runs on every layout until m_LayoutInitialised is set. After a layout stream was loaded, it
    ''' reports the selection restored by OnLoadUserSettings once through ChangeSelection and then
    ''' scrolls so the selection start is visible. Without a loaded layout only the scrolling
    ''' happens, on each pass. Errors go to the trace instead of breaking the layout.
    ''' </summary>
    Protected Overrides Sub OnLayout()
        MyBase.OnLayout()
        Try
            If Not m_LayoutInitialised Then
                If m_IsLayoutSet Then
                    Try
                        If Me.Enabled Then
                            ChangeSelection()
                        End If
                    Catch ex As Exception
                        m_Portal.Trace.BW2Trace(ex, Me)
                    Finally
                        m_LayoutInitialised = True
                    End Try
                End If
                MakeSelectionVisible()
            End If
        Catch ex As Exception
            m_Portal.Trace.BW2Trace(ex, Me)
        End Try
    End Sub
    ''' <summary>
    ''' Writes format version 4. The order must match OnSetLayoutStream: selection type, week-day
    ''' count, rule count with six fields per rule, the remember flag, the related calendar name,
    ''' and finally one ID column per rule. OnSetLayoutStream reads those trailing ID columns only
    ''' for versions above 3.
    ''' </summary>
    Protected Overrides Sub OnGetLayoutStream(ByRef Writer As BinaryWriter)
        Writer.Write(4)
        Writer.Write(SelectionType)
        Writer.Write(m_WeekDayCount)

        Writer.Write(m_Rules.Count)
        For Each Rule As Rules.Rule In m_Rules.m_Rules
            Writer.Write(Rule.m_InternalName)
            Writer.Write(Rule.m_SQL)
            Writer.Write(Rule.m_StartDateColumn)
            Writer.Write(Rule.m_EndDateColumn)
            ' Color.Empty converts to 0, which the reader turns back into Color.Empty.
            Writer.Write(Rule.m_BGColor.ToArgb())
            ' TriState is stored as its byte value, so the enum numbers are part of the stored
            ' format.
            Writer.Write(CType(Rule.m_FontBold, Byte))
        Next

        Writer.Write(m_RememberSelection)
        ' BinaryWriter.Write throws for a Nothing string, so Nothing is written as an empty
        ' string.
        Writer.Write(If(m_RelatedCalendarNameFromLayout, ""))
        For Each rule As Rules.Rule In m_Rules.m_Rules
            Writer.Write(If(rule.m_IDColumn, ""))
        Next
    End Sub


    ''' <summary>
    ''' Reads the fields in the order OnGetLayoutStream wrote them, each group gated by the version.
    ''' If the first integer cannot be read, all defaults are left. m_IsLayoutSet is set before
    ''' anything else, so OnLayout treats the layout as loaded even then.
    ''' </summary>
    Protected Overrides Sub OnSetLayoutStream(ByRef Reader As System.IO.BinaryReader)
        m_IsLayoutSet = True
        Dim version As Integer = -1
        Try
            version = Reader.ReadInt32()
        Catch ex As Exception
            'eat exception, because first releases had no version
            Return
        End Try

        If version >= 0 Then
            SelectionType = CType(Reader.ReadInt32(), DaySelection)

            m_WeekDayCount = Reader.ReadInt32()
            ' Values outside 1..7 fall back to a full week.
            If m_WeekDayCount < 1 OrElse m_WeekDayCount > 7 Then
                m_WeekDayCount = 7
            End If

        End If

        If version > 0 Then

            ' The rule count is read only once, because a For loop evaluates its end value only at
            ' the start.
            For i As Integer = 0 To Reader.ReadInt32() - 1
                Dim rule As New Rules.Rule

                rule.m_InternalName = Reader.ReadString()
                rule.m_SQL = Reader.ReadString()
                rule.m_StartDateColumn = Reader.ReadString()
                rule.m_EndDateColumn = Reader.ReadString()

                Dim rgb As Integer = Reader.ReadInt32()
                ' 0 stands for no color, matching the writer.
                If rgb = 0 Then
                    rule.m_BGColor = System.Drawing.Color.Empty
                Else
                    rule.m_BGColor = System.Drawing.Color.FromArgb(rgb)
                End If

                rule.m_FontBold = CType(Reader.ReadByte(), TriState)
                m_Rules.Add(rule)
            Next
        End If

        If version > 1 Then
            m_RememberSelection = Reader.ReadBoolean()
        End If

        If version > 2 Then
            m_RelatedCalendarNameFromLayout = Reader.ReadString()
            m_RelatedCalendarName = m_RelatedCalendarNameFromLayout
        End If

        If version > 3 Then
            For Each rule As Rules.Rule In m_Rules.m_Rules
                rule.m_IDColumn = Reader.ReadString()
            Next
        End If

        ' Streams before version 4 have no ID column, so it is derived the way InitializeRule does
        ' it. The rule SQL runs with the filter 0=1, so only the schema comes back, and a third
        ' column of string or integer type becomes the ID column. Statements containing "*" are
        ' skipped, since InitializeRule rejects them. A failing query is ignored and leaves the
        ' column empty.
        If version <= 3 Then
            For Each rule As Rules.Rule In Me.m_Rules.m_Rules
                If rule.m_SQL.Trim() <> "" AndAlso rule.m_SQL.IndexOf("*") = -1 Then

                    Dim table As Table = Nothing

                    Try
                        table = Me.GetTable(GetStatement(rule.m_SQL, "0=1"))
                    Catch ex As Exception

                    End Try

                    If table Is Nothing = False AndAlso table.Columns.Count > 2 Then

                        If table.Columns.Column(2).DataType = DataTypeEnum.tString OrElse table.Columns.Column(2).DataType = DataTypeEnum.tInteger Then
                            rule.m_IDColumn = table.Columns.Column(2).Name
                        End If

                    End If

                End If
            Next
        End If
    End Sub
    ''' <summary>
    ''' Appends a non-empty text as its own line.
    ''' </summary>
    Private Sub WriteSearchTextToText(ByVal Buf As Text.StringBuilder, ByVal Name As String)
        If Name <> "" Then
            Buf.Append(Name)
            Buf.Append(vbCrLf)
        End If
    End Sub
    ''' <summary>
    ''' Appends a column name only once; Cols remembers the names already written.
    ''' </summary>
    Private Sub WriteSearchTextToColumn(ByVal Buf As Text.StringBuilder, ByVal ColName As String, ByVal Cols As Hashtable)
        If ColName <> "" AndAlso Not Cols.ContainsKey(ColName) Then
            Cols.Add(ColName, ColName)
            Buf.Append(ColName)
            Buf.Append(vbCrLf)
        End If
    End Sub
    ''' <summary>
    ''' Collects every rule SQL text and the distinct start and end column names, one per line, into
    ''' a local buffer.
    ''' </summary>
    Private Sub WriteSearchText() 'Searchtext=what should be searched in the global search.

        Dim Buf As New Text.StringBuilder(500)
        Dim Cols As New Hashtable
        For Each rule As Rules.Rule In Me.m_Rules.m_Rules
            WriteSearchTextToText(Buf, rule.m_SQL)
            WriteSearchTextToColumn(Buf, rule.m_StartDateColumn, Cols)
            WriteSearchTextToColumn(Buf, rule.m_EndDateColumn, Cols)

        Next

    End Sub


    Public Overrides Function SupportsUserSettingVersions() As Boolean
        Return True
    End Function


    ''' <summary>
    ''' Keys are prefixed with the control GUID so several pickers keep separate values. When dates
    ''' are not remembered, or a saved date is missing, the defaults depend on the selection type:
    ''' Single picks today, Timespan picks today plus six days, and Week picks Monday through Sunday
    ''' of the current week. Timespan and Week also reset the week-day count to 7.
    ''' </summary>
    Protected Overrides Sub OnLoadUserSettings()

        m_OffsetFromActualDay = Me.UserSettings.GetInteger(Me.GUID + "BW2OffsetFromActualDay")
        Dim FirstSelectedDate = Me.UserSettings.GetDate(Me.GUID + "BW2FirstSelectedDate")
        Dim EndSelectedDate = Me.UserSettings.GetDate(Me.GUID + "BW2EndSelectedDate")

        ' Example in Week mode on a Wednesday: GetWeekStartDate steps two days back to Monday, and
        ' the end is that Monday plus 6 days, the Sunday.
        If (Not (m_RememberSelection)) OrElse
            (FirstSelectedDate = DateTime.MinValue OrElse
            EndSelectedDate = DateTime.MinValue) Then

            Select Case SelectionType
                Case DaySelection.Single
                    FirstSelectedDate = DateAndTime.Today
                    EndSelectedDate = DateAndTime.Today
                Case DaySelection.Timespan
                    m_WeekDayCount = m_DEFAULT_WEEKDAYCOUNT
                    FirstSelectedDate = DateAndTime.Today
                    EndSelectedDate = DateAndTime.Today.AddDays(m_WeekDayCount - 1)
                Case DaySelection.Week
                    m_WeekDayCount = m_DEFAULT_WEEKDAYCOUNT
                    FirstSelectedDate = GetWeekStartDate(DateAndTime.Today)
                    EndSelectedDate = FirstSelectedDate.AddDays(m_WeekDayCount - 1)
            End Select
            ' For any other selection type the loaded values are kept, and they are applied only
            ' if both are set.
            If (FirstSelectedDate <> DateTime.MinValue AndAlso
                EndSelectedDate <> DateTime.MinValue) Then
                Me.SetSelectionInner(FirstSelectedDate, EndSelectedDate)
                ' Flags the restored selection so the next ChangeSelection, from OnLayout or a
                ' mouse up, reports it.
                Me.m_SelectionChanged = True
            End If
        Else
            Me.SetSelectionInner(FirstSelectedDate, EndSelectedDate)
            Me.m_SelectionChanged = True
        End If
    End Sub
    ''' <summary>
    ''' Start and end are saved even when m_RememberSelection is off; OnLoadUserSettings decides
    ''' whether to use them.
    ''' </summary>
    Protected Overrides Sub OnSaveUserSettings()

        Me.UserSettings.SetValue(Me.GUID + "BW2OffsetFromActualDay", Me.m_OffsetFromActualDay)
        Me.UserSettings.SetValue(Me.GUID + "BW2FirstSelectedDate", m_SelectionStartDate)
        Me.UserSettings.SetValue(Me.GUID + "BW2EndSelectedDate", m_SelectionEndDate)

    End Sub


    ''' <summary>
    ''' The size of a single panel, 149 × 151.
    ''' </summary>
    Public Overrides Function GetPreferredSize() As Size
        Return New Size(m_DEFAULT_DEWIDTH, m_DEFAULT_DEHEIGHT)
    End Function
    Public Overrides ReadOnly Property GetDefaultSize() As Size
        Get
            Return Me.GetPreferredSize()
        End Get
    End Property
#Region " OnResize "
    ''' <summary>
    ''' Popup mode pins the size to one panel plus the button strip and writes it back through the
    ''' ByRef Size. Otherwise the panel count is the number of whole panels that fit in each
    ''' direction, at least one each; 460 × 320 gives 3 × 2 = 6 panels. Panels are added or removed
    ''' at the end to reach that count, then the arrow and panel rectangles are recomputed.
    ''' </summary>
    Protected Overrides Sub OnResize(ByRef Position As System.Drawing.Point, ByRef Size As System.Drawing.Size)


        If m_IsPopUp Then
            Size.Height = m_DEFAULT_DEHEIGHT + m_PopUpButtonRegionRect.Height
            Size.Width = m_DEFAULT_DEWIDTH
            Return
        End If
        Dim WidthPosibleElements As Integer = CInt(Size.Width \ m_DEFAULT_DEWIDTH)
        Dim HeightPosibleElements As Integer = CInt(Size.Height \ m_DEFAULT_DEHEIGHT)

        If WidthPosibleElements <= 0 Then
            WidthPosibleElements = 1
        End If
        If HeightPosibleElements <= 0 Then
            HeightPosibleElements = 1
        End If
        Dim hasElements As Boolean = m_DatePickerElements.Count > 0



        ' New panels are built without rule marks, so SetItems reloads them; when no panels
        ' existed before, no reload is done here.
        If WidthPosibleElements * HeightPosibleElements > m_DatePickerElements.Count Then
            While WidthPosibleElements * HeightPosibleElements > m_DatePickerElements.Count
                Add()
            End While
            If hasElements Then
                Me.SetItems()
            End If

        Else
            ' At least one panel is kept even when the control is smaller than a panel.
            While (m_DatePickerElements.Count >= 2) AndAlso (WidthPosibleElements * HeightPosibleElements < m_DatePickerElements.Count)
                RemoveLast()
            End While
        End If

        Dim backImage As Size = Me.Skin.ControlSkin.GetImage(m_BackwardIconKey).Size
        Dim forwardImage As Size = Me.Skin.ControlSkin.GetImage(m_ForwardIconKey).Size

        m_BackwardIconRectangle = New Rectangle(0, 0, backImage.Width, backImage.Height)
        ' The forward arrow is right-aligned to the width of one row of panels; 3 columns put it
        ' at 447 minus the icon width, inside the top-right panel's header.
        m_ForwardIconRectangle = New Rectangle(WidthPosibleElements * m_DEFAULT_DEWIDTH - forwardImage.Width, _
                                                0, forwardImage.Width, forwardImage.Height)

        SetRectangles()
    End Sub
#End Region


    ''' <summary>
    ''' Paints each panel's header and day area with the default font, brush and pen. Then it paints
    ''' the popup strip background, and last a 3D border around the whole grid of panels plus the
    ''' strip.
    ''' </summary>
    Protected Overrides Sub OnRefresh(ByVal Draw As OblaTec.BW2Browser.Forms.Drawing)
        For i As Integer = 0 To m_DatePickerElements.Count - 1

            Dim el As Element = CType(m_DatePickerElements(i), Element)
            Draw.Font = m_Font
            Draw.FontBrush = Me.m_FontBrushActualMonth
            Draw.Pen = m_PenLine

            DrawHeader(Draw, el)
            DrawDays(Draw, el)
        Next
        If Me.m_IsPopUp Then
            Me.Skin.ControlSkin.DrawDatePickerBackground(Draw, Me.m_PopUpButtonRegionRect, OblaTec.BW2Browser.Skin.DatePickerType.PopUp)
        End If
        Dim xHeigth As Integer = m_TotalElementsInHeight * m_DEFAULT_DEHEIGHT
        If Me.m_IsPopUp Then
            xHeigth += m_PopUpButtonRegionRect.Height
        End If
        'Draw a border to the size of the control
        Me.skin.ControlSkin.DrawBorder(Draw, New Rectangle(New Point(), New Size(m_TotalElementsInWidth * m_DEFAULT_DEWIDTH, xHeigth)), OblaTec.BW2Browser.Skin.ControlState.Normal, OblaTec.BW2Browser.Skin.BorderStyle.Border3D)
    End Sub


    ''' <summary>
    ''' Draws the week-number column. Each number is right- and bottom-aligned in its 18 px cell,
    ''' with a vertical line on the cell's right edge, and clipping keeps the text inside the
    ''' column.
    ''' </summary>
    Private Sub DrawWeeksOfYear(ByVal Draw As OblaTec.BW2Browser.Forms.Drawing, ByVal Element As Element)
        Draw.SetClip(New Region(Element.m_WeeksOfYearRectangle))
        Me.skin.ControlSkin.DrawDatePickerBackground(Draw, Element.m_WeeksOfYearRectangle, DatePickerType)
        For i As Integer = 0 To Element.m_WeeksOfYear.Count - 1
            Dim tmp As Element.Day = CType(Element.m_WeeksOfYear(i), Element.Day)
            Dim tmpWidth As Integer
            Dim tmpHeight As Integer
            Dim tmpYPos As Integer
            Draw.Font = m_FontWeekOfYear
            tmpWidth = CInt(Draw.GetTextWidth(tmp.m_WeekOfYear.ToString()))
            tmpHeight = CInt(Draw.GetTextHeight(tmp.m_WeekOfYear.ToString()))
            tmpYPos = tmp.m_Rectangle.Bottom - tmpHeight

            Draw.Pen = m_PenLine
            Draw.FontBrush = m_FontBrushWeekOfYear
            Draw.DrawString(tmp.m_Rectangle.Right - tmpWidth, tmpYPos, tmp.m_WeekOfYear.ToString())
            Draw.DrawLine(tmp.m_Rectangle.Right, tmp.m_Rectangle.Y, tmp.m_Rectangle.Right, tmp.m_Rectangle.Bottom)
        Next
        Draw.ResetClip()
    End Sub

    ''' <summary>
    ''' Draws the month name and year centered in the header. An arrow is drawn only if its whole
    ''' rectangle lies inside this panel's header, so with several panels the back arrow shows on
    ''' the top-left panel and the forward arrow on the top-right one. Both are drawn 3 px lower
    ''' than their hit area.
    ''' </summary>
    Private Sub DrawHeader(ByVal Draw As OblaTec.BW2Browser.Forms.Drawing, ByVal Element As Element)
        With Element
            Draw.SetClip(New Region(.m_HeaderRectangle))

            Me.skin.ControlSkin.DrawHeaderBackground(Draw, .m_HeaderRectangle, OblaTec.BW2Browser.Skin.ControlState.Normal, 0, OblaTec.BW2Browser.Skin.HeaderSubType.DatePicker)

            m_FormatHeaderDate = "MMMM yyyy"


            Dim tmpMonthString As String = Format(.GetHeaderAsDate(), m_FormatHeaderDate)
            Dim infoDatePicker As Skin.TextRenderInfo = New Skin.TextRenderInfo(OblaTec.BW2Browser.Skin.TextAlignment.Center, OblaTec.BW2Browser.Skin.TextAlignment.Center, System.Drawing.StringTrimming.EllipsisCharacter)
            Me.Skin.ControlSkin.DrawText(Draw, .m_HeaderRectangle, tmpMonthString, OblaTec.BW2Browser.Skin.ControlState.Normal, infoDatePicker)

            If .m_HeaderRectangle.Contains(m_BackwardIconRectangle) Then
                Me.Skin.ControlSkin.DrawImage(Draw, New Rectangle(m_BackwardIconRectangle.X, m_BackwardIconRectangle.Y + 3, m_BackwardIconRectangle.Width, m_BackwardIconRectangle.Height), m_BackwardIconKey, OblaTec.BW2Browser.Skin.ControlState.Normal, New OblaTec.BW2Browser.Skin.IconInfo(OblaTec.BW2Browser.Skin.IconAlignment.Center, OblaTec.BW2Browser.Skin.IconAlignment.Center))

            End If
            If .m_HeaderRectangle.Contains(m_ForwardIconRectangle) Then
                Me.Skin.ControlSkin.DrawImage(Draw, New Rectangle(m_ForwardIconRectangle.X, m_ForwardIconRectangle.Y + 3, m_ForwardIconRectangle.Width, m_ForwardIconRectangle.Height), m_ForwardIconKey, OblaTec.BW2Browser.Skin.ControlState.Normal, New OblaTec.BW2Browser.Skin.IconInfo(OblaTec.BW2Browser.Skin.IconAlignment.Center, OblaTec.BW2Browser.Skin.IconAlignment.Center))

            End If
            ' An outer 3D border, then a header border one pixel inside it.
            Me.skin.ControlSkin.DrawBorder(Draw, New Rectangle(.m_HeaderRectangle.Location, .m_HeaderRectangle.Size), OblaTec.BW2Browser.Skin.ControlState.Normal, OblaTec.BW2Browser.Skin.BorderStyle.Border3D)
            Me.skin.ControlSkin.DrawBorder(Draw, New Rectangle(New Point(.m_HeaderRectangle.X + 1, .m_HeaderRectangle.Y + 1), New Size(.m_HeaderRectangle.Width - 1, .m_HeaderRectangle.Height - 1)), OblaTec.BW2Browser.Skin.ControlState.Normal, OblaTec.BW2Browser.Skin.BorderStyle.BorderHeader)

            Draw.ResetClip()
        End With
    End Sub

    ''' <summary>
    ''' Skin variant for backgrounds; popup mode uses its own.
    ''' </summary>
    Private ReadOnly Property DatePickerType() As OblaTec.BW2Browser.Skin.DatePickerType
        Get
            If IsPopUp Then
                Return OblaTec.BW2Browser.Skin.DatePickerType.PopUp
            Else
                Return OblaTec.BW2Browser.Skin.DatePickerType.Default
            End If
        End Get
    End Property

    ''' <summary>
    ''' Paints the day cells of one panel. Days outside the panel's month are gray, and days
    ''' carrying rule items get the rule's font style and background. The selection fill covers the
    ''' panel's own days, and also the adjacent-month days when only one panel exists. Weekday
    ''' initials, week numbers and the red outline of today are drawn after all cells.
    ''' </summary>
    Private Sub DrawDays(ByVal Draw As OblaTec.BW2Browser.Forms.Drawing, ByVal Element As Element)
        With Element
            Draw.SetClip(New Region(.m_DaysRectangle))

            Me.skin.ControlSkin.DrawDatePickerBackground(Draw, .m_DaysRectangle, DatePickerType)

            Dim DayToday As Rectangle = Nothing
            For i As Integer = 0 To .m_Days.Count - 1
                Dim tmp As Element.Day = CType(.m_Days(i), Element.Day)
                Dim tmpWidth As Integer
                Dim tmpHeight As Integer
                Dim tmpXPos As Integer
                Dim tmpYPos As Integer

                Draw.Font = m_Font
                Dim currFontBrush As SolidBrush = m_FontBrushActualMonth
                If tmp.m_IsLastMonth OrElse tmp.m_IsNextMonth Then
                    currFontBrush = m_FontBrushNotActualMonth
                End If
                Dim dayFont As System.Drawing.Font = Nothing
                If tmp.m_Items.Count > 0 Then
                    ' A new Font with the rule style is created for each marked day and disposed
                    ' right after its text is drawn.
                    dayFont = New System.Drawing.Font(Draw.Font, tmp.Style.m_FontStyle)
                    Draw.Font = dayFont

                    If Not tmp.Style.m_BGBrush Is Nothing Then
                        Draw.Brush = tmp.Style.m_BGBrush
                        Draw.FillRectangle(tmp.m_Rectangle)
                    End If
                End If
                Dim isActualMonth As Boolean = Not tmp.m_IsLastMonth AndAlso Not tmp.m_IsNextMonth
                If Not IsSelectionEmpty() Then
                    If isActualMonth OrElse m_DatePickerElements.Count <= 1 Then
                        ' The cell's full date is rebuilt from the panel month, shifted by one for
                        ' adjacent days; day 30 flagged as last month becomes the 30th of the
                        ' month before the panel's month.
                        Dim tmpDate As Date = Element.GetHeaderAsDate()
                        If tmp.m_IsLastMonth Then
                            tmpDate = tmpDate.AddMonths(-1)
                        ElseIf tmp.m_IsNextMonth Then
                            tmpDate = tmpDate.AddMonths(1)
                        End If
                        tmpDate = New Date(tmpDate.Year, tmpDate.Month, tmp.m_DayOfMonth)
                        Dim isLaterThanBegin As Boolean = m_SelectionStartDate <= tmpDate
                        Dim isEarlierThanEnd As Boolean = m_SelectionEndDate >= tmpDate
                        If isLaterThanBegin Then
                            If isEarlierThanEnd Then
                                currFontBrush = Me.m_FontBrushSelected
                                Draw.Brush = Me.m_BrushSelected
                                Draw.FillRectangle(tmp.m_Rectangle)
                            End If
                        End If

                    End If
                End If
                ' Day numbers are right- and bottom-aligned in the 18 px cell.
                tmpWidth = CInt(Draw.GetTextWidth(tmp.m_DayOfMonth.ToString()))
                tmpHeight = CInt(Draw.GetTextHeight(tmp.m_DayOfMonth.ToString()))
                tmpXPos = tmp.m_Rectangle.Right - tmpWidth
                tmpYPos = tmp.m_Rectangle.Bottom - tmpHeight

                Draw.FontBrush = currFontBrush

                Draw.DrawString(tmpXPos, tmpYPos, tmp.m_DayOfMonth.ToString())
                If dayFont IsNot Nothing Then
                    Draw.Font = m_Font
                    dayFont.Dispose()
                End If
                If tmp.m_IsToday Then
                    DayToday = tmp.m_Rectangle
                End If
            Next

            Draw.Font = m_Font
            Draw.Pen = m_PenLine
            Draw.FontBrush = m_FontBrushActualMonth
            DrawWeekDays(Draw, Element)
            DrawWeeksOfYear(Draw, Element)
            ' DayToday stays empty when today is not among this panel's cells. The outline is
            ' drawn after all fills, so no fill covers it.
            If Not DayToday.IsEmpty Then
                Draw.Pen = Me.m_PenToday
                Draw.DrawRectangle(DayToday)
            End If

            Draw.ResetClip()

        End With
    End Sub

    ''' <summary>
    ''' Starts from the next Monday (today, if it is one) so the seven initials run Monday to Sunday
    ''' in the current culture's day names, matching the Monday-first grid. Each initial is
    ''' right-aligned to its column, with column i ending at X + (i + 1) × 18. A separator line is
    ''' drawn under the row.
    ''' </summary>
    Private Sub DrawWeekDays(ByVal Draw As OblaTec.BW2Browser.Forms.Drawing, ByVal Element As Element)
        Dim DayDate As Date = Date.Now
        Do While Not DayDate.DayOfWeek = DayOfWeek.Monday
            DayDate = DayDate.AddDays(1)
        Loop

        With Element.m_DaysRectangle

            For i As Integer = 0 To 6
                Dim Text As String = Microsoft.VisualBasic.Left(Format(DayDate, "dddd"), 1)

                DayDate = DayDate.AddDays(1)

                Dim TextWidth As Integer = CInt(Draw.GetTextWidth(Text))
                Dim TextHeight As Integer = CInt(Draw.GetTextHeight(Text))
                Dim TextYPos As Integer = .Y + m_DEFAULT_DAYSIZE - TextHeight
                Dim TextXPos As Integer = .X + i * m_DEFAULT_DAYSIZE + m_DEFAULT_DAYSIZE

                Draw.DrawString(TextXPos - TextWidth, TextYPos, Text)
            Next
            Draw.DrawLine(.X, .Y + m_DEFAULT_DAYSIZE, .X + .Width - 5, .Y + m_DEFAULT_DAYSIZE)
        End With
    End Sub

#Region "PopUp"
    ''' <summary>
    ''' Reading returns the popup date boxed as Object. Setting a different Date switches to Single
    ''' selection, rebuilds the view as one panel on that month unless the value is Date.MinValue,
    ''' selects the date part and arms m_PopUpClicked. Any non-Date value only shows an
    ''' invalid-value message.
    ''' </summary>
    Public Property Value() As Object Implements OblaTec.BW2Browser.Tools.IPopUpControl.Value
        <DebuggerStepThrough()> _
        Get
            Return Me.m_PopUpValue
        End Get
        Set(ByVal Value As Object)
            If TypeOf (Value) Is Date Then
                If m_PopUpValue <> CDate(Value) Then
                    m_PopUpClicked = True
                    m_SelectionChoice = DaySelection.Single
                    m_PopUpValue = CDate(Value)
                    If m_PopUpValue <> Date.MinValue Then
                        AddPopUp(m_PopUpValue)
                    End If
                    m_SelectionStartDate = m_PopUpValue.Date()
                    m_SelectionEndDate = m_PopUpValue.Date()
                End If
            Else
                ShowInvalidValueMessage()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Turning popup mode on reserves a strip ButtonHeight + 5 high below the panel and places
    ''' Clear and Today side by side. With the 1 px line pen the margin is 18 + 1 = 19, and each
    ''' button is CInt((149 - 38) / 2) - 4 = 56 - 4 = 52 wide, since CInt rounds 55.5 to the even
    ''' 56. Clear starts at x 19 and Today at 19 + 52 + 8 = 79; both sit at y 153, just below the
    ''' 151 px panel.
    ''' </summary>
    Friend Property IsPopUp() As Boolean
        <DebuggerStepThrough()> _
        Get
            Return m_IsPopUp
        End Get
        Set(ByVal Value As Boolean)
            If Not m_IsPopUp = Value Then
                m_IsPopUp = Value
                If m_IsPopUp = True Then
                    Dim ButtonHeight As Integer = m_Application.CurrentStyle.Metrics.ButtonHeight

                    m_PopUpButtonRegionRect = New Rectangle(0, _
                                                            m_DEFAULT_DEHEIGHT, _
                                                            m_DEFAULT_DEWIDTH, _
                                                            ButtonHeight + 5)


                    Dim linePopUpWidth As Integer = m_DEFAULT_DAYSIZE + CInt(m_PenLine.Width)
                    Dim linePopUpYPos As Integer = 153

                    Dim linePopUpButtonWidth As Integer = CInt((m_DEFAULT_DEWIDTH - (2 * linePopUpWidth)) / 2) - 4


                    Dim PopUpButtonClearPos As Rectangle = New Rectangle(linePopUpWidth, linePopUpYPos, linePopUpButtonWidth, ButtonHeight)
                    Dim PopUpButtonTodayPos As Rectangle = New Rectangle(linePopUpWidth + PopUpButtonClearPos.Width + 8, linePopUpYPos, linePopUpButtonWidth, ButtonHeight)


                    m_PopUpButtonClear.CaptionKey = "Clear"
                    m_PopUpButtonClear.Rect = PopUpButtonClearPos
                    m_PopUpButtonToday.CaptionKey = "Today"
                    m_PopUpButtonToday.Rect = PopUpButtonTodayPos

                Else
                    m_PopUpButtonRegionRect = Rectangle.Empty
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' Changing the type adjusts an existing selection. Single collapses a multi-day selection to
    ''' its start day and raises the event. Week resets the week-day count to 7 only when it is out
    ''' of range; SetSelection then trims start + 7 days to start + 6. Timespan keeps the selection
    ''' as it is.
    ''' </summary>
    Public Property SelectionType() As DaySelection
        <DebuggerStepThrough()> _
        Get
            Return m_SelectionChoice
        End Get
        Set(ByVal Value As DaySelection)
            If m_SelectionChoice <> Value Then
                m_SelectionChoice = Value

                If Not Me.IsSelectionEmpty() Then
                    Dim tmp As Integer = SelectedDaysCount()
                    Select Case m_SelectionChoice
                        Case DaySelection.Single
                            If CalcSelectedDaysCount(m_SelectionStartDate, m_SelectionStartDate) <> tmp Then

                                Me.SetSelection(Me.m_SelectionStartDate, Me.m_SelectionStartDate)

                            End If
                        Case DaySelection.Week
                            If (m_WeekDayCount <= 0) OrElse (m_WeekDayCount > 7) Then
                                m_WeekDayCount = 7
                                m_SelectionEndDate = m_SelectionStartDate.AddDays(m_WeekDayCount)

                                SetSelection(m_SelectionStartDate, Me.m_SelectionEndDate)
                            End If
                    End Select

                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' Out-of-range values become 7. In Week mode, an existing selection of another length is
    ''' re-anchored at its start: for a selection starting on a Monday, a count of 5 selects Monday
    ''' to Friday and raises the event.
    ''' </summary>
    Public Property SelectionTypeWeekDayCount() As Integer
        <DebuggerStepThrough()> _
        Get
            Return m_WeekDayCount
        End Get
        Set(ByVal Value As Integer)


            If m_WeekDayCount <> Value Then
                If (Value <= 0) OrElse (Value > 7) Then
                    Value = 7
                End If

                m_WeekDayCount = Value
                If Me.m_SelectionChoice = DaySelection.Week Then
                    If Not Me.IsSelectionEmpty Then
                        If Me.SelectedDaysCount <> Me.m_WeekDayCount Then
                            Me.SetSelection(Me.m_SelectionStartDate, Me.m_SelectionStartDate.AddDays(Me.m_WeekDayCount - 1))
                        End If

                    End If
                End If

            End If
        End Set
    End Property
    ''' <summary>
    ''' Inclusive day count from day-of-year numbers. Within one year, day 10 to day 16 gives 7.
    ''' Across one year end the start year's length is added, so day 364 of a 365-day year to day 2
    ''' gives 365 + 2 - 364 + 1 = 4. An empty selection counts 0.
    ''' </summary>
    Public ReadOnly Property SelectedDaysCount() As Integer
        Get
            If Me.IsSelectionEmpty Then Return 0
            If m_SelectionEndDate.Year = m_SelectionStartDate.Year Then
                Return m_SelectionEndDate.DayOfYear - m_SelectionStartDate.DayOfYear + 1
            Else
                Dim daysInYear As Integer = 365
                If Date.IsLeapYear(m_SelectionStartDate.Year) Then
                    daysInYear = 366
                End If
                Return daysInYear + m_SelectionEndDate.DayOfYear - m_SelectionStartDate.DayOfYear + 1
            End If
        End Get
    End Property
    ''' <summary>
    ''' Setting the maximum trims an existing longer selection to start + maximum - 1 and raises the
    ''' event; a shorter selection is left alone.
    ''' </summary>
    Public Property MaximalSelectedDaysCount() As Integer
        <DebuggerStepThrough()> _
        Get
            Return Me.m_SelectionMaxDaysCount
        End Get
        Set(ByVal value As Integer)
            m_SelectionMaxDaysCount = value
            If Me.IsSelectionEmpty Then Return
            If Me.SelectedDaysCount > m_SelectionMaxDaysCount Then
                Me.SetSelection(Me.m_SelectionStartDate, Me.m_SelectionStartDate.AddDays(m_SelectionMaxDaysCount - 1))
            End If
        End Set
    End Property
    Public ReadOnly Property SelectionStartDate() As Date
        Get
            Return m_SelectionStartDate
        End Get
    End Property
    Public ReadOnly Property SelectionEndDate() As Date
        Get
            Return m_SelectionEndDate
        End Get
    End Property

    Public ReadOnly Property MonthCount() As Integer
        Get
            Return Me.m_DatePickerElements.Count
        End Get
    End Property
    ''' <summary>
    ''' Dates of the last and first cells shown, adjacent-month cells included; Date.MinValue in the
    ''' cases GetLastVisibleDate and GetFirstVisibleDate describe.
    ''' </summary>
    Public ReadOnly Property LastDate() As Date
        Get
            Return GetLastVisibleDate(False)
        End Get
    End Property
    Public ReadOnly Property FirstDate() As Date
        Get
            Return GetFirstVisibleDate(False)
        End Get
    End Property

    ''' <summary>
    ''' Reading gives the first day of the last panel's month. Writing scrolls by the month
    ''' difference between that month and the given date, and reloads data if the view moved.
    ''' </summary>
    Public Property LastElementDate() As Date
        Get
            Dim LastActualMonthDate As Date = GetLastVisibleDate(True)
            Return New Date(LastActualMonthDate.Year, LastActualMonthDate.Month, 1)
        End Get
        Set(ByVal value As Date)
            Dim LastActualMonthDate As Date = GetLastVisibleDate(True)
            If AddElement(LastActualMonthDate, value) Then
                RefreshData()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Reading gives the first day of the first panel's month. Writing scrolls through AddElement
    ''' until that month is the given date's month, and reloads if it moved.
    ''' </summary>
    Public Property FirstElementDate() As Date
        Get
            Return GetFirstVisibleDate(True)
        End Get
        Set(ByVal value As Date)

            Dim FristActualMonthDate As Date = GetFirstVisibleDate(True)
            If AddElement(FristActualMonthDate, value) Then
                RefreshData()
            End If
        End Set
    End Property
#End Region

#Region "LayoutEditor"

    ''' <summary>
    ''' Run-time name of the related control; only the value set in the layout editor is stored in
    ''' the layout.
    ''' </summary>
    Public Property RelatedCalendarName() As String
        Get
            Return m_RelatedCalendarName
        End Get
        Set(ByVal Value As String)
            m_RelatedCalendarName = Value
        End Set
    End Property


    Protected Overrides Sub OnLeaveEditmode()
        m_EditItem = Nothing
    End Sub
    ''' <summary>
    ''' Selecting a row in the rules list loads that rule's SQL, color and bold state into the
    ''' editor fields.
    ''' </summary>
    Protected Overrides Sub OnEditControlEvent(ByRef EditItem As BusinessItem, ByVal sender As OblaTec.BW2Browser.Forms.Control, ByVal e As OblaTec.BW2Browser.Forms.ControlEventArg)
        Select Case sender.Name
            Case "RulesList"
                Select Case e.Name
                    Case "RowSelect"
                        Dim ruleKey As String = CStr(e.Argument("Key"))
                        SetRule(Me.m_EditItem, Me.m_Rules.Item(ruleKey))

                End Select
        End Select
    End Sub


    ''' <summary>
    ''' Fills the editor from the control, with the week count field editable only in Week mode. If
    ''' a rules list exists, it is bound to the rules and the rule selected before stays selected.
    ''' Otherwise the first rule is selected, or the rule fields are cleared when there are no
    ''' rules. The list value is then set again so it shows that selection.
    ''' </summary>
    Protected Overrides Sub OnFillEditProperties(ByRef EditItem As BusinessItem)
        m_EditItem = EditItem

        With EditItem.Properties
            .Item("SelectionType").Value = CInt(SelectionType)
            If SelectionType = DaySelection.Week Then
                .Item("SelectionTypeWeekCount").ReadOnly = False
            Else
                .Item("SelectionTypeWeekCount").ReadOnly = True
            End If
            .Item("SelectionTypeWeekCount").OverrideReadOnly(m_WeekDayCount)

            If .Exists("RememberSelection") Then
                .Item("RememberSelection").Value = m_RememberSelection

            End If
            If .Exists("RelatedCalendar") Then
                .Item("RelatedCalendar").ListItems = GetCalendarControls()
                .Item("RelatedCalendar").Value = m_RelatedCalendarNameFromLayout
            End If

            If EditItem.Host.ControlNames.ContainsKey("RulesList") Then

                CType(EditItem.Host.Control("RulesList"), OblaTec.BW2Browser.Tools.List).Value = Me.GetRuleListItems()
                Me.m_RulesList = CType(EditItem.Host.Control("RulesList"), OblaTec.BW2Browser.Tools.List)
                Dim oldRuleListItem As OblaTec.BW2Browser.Tools.ListItem = m_RulesList.abf.SelectedItem
                If oldRuleListItem Is Nothing Then
                    If m_RulesList.abf.Count > 0 Then
                        m_RulesList.abf.Item(0).Selected = True
                        SetRule(EditItem, m_Rules.Item(CStr(m_RulesList.abf.Item(0).Key)))
                    Else
                        SetRule(EditItem, Nothing)
                    End If
                Else
                    SetRule(EditItem, m_Rules.Item(CStr(oldRuleListItem.Key)))
                End If
                CType(EditItem.Host.Control("RulesList"), List).Value = Me.m_RulesList.abf
            End If

        End With
    End Sub


    '-----------------------------------------------------------------------------------
    '- Retrieve property changes
    '-----------------------------------------------------------------------------------
    Protected Overrides Sub OnEditPropertyChanged(ByRef EditItem As BusinessItem, ByVal Name As String, ByVal NewValue As Object)
        ' Applies editor changes unless they are echoes written by SetRule or the list handlers.
        If Not Me.m_IgnoreChanges Then
            With EditItem
                Select Case Name
                    Case "SelectionType"
                        Me.SelectionType = CType(NewValue, DaySelection)
                        If Me.SelectionType = DaySelection.Week Then
                            .Properties.Item("SelectionTypeWeekCount").ReadOnly = False
                            .Properties.Item("SelectionTypeWeekCount").Value = Me.m_WeekDayCount
                        Else
                            .Properties.Item("SelectionTypeWeekCount").ReadOnly = True
                        End If

                    Case "SelectionTypeWeekCount"
                        ' An invalid count is replaced by the current one, or by 7 if that is
                        ' invalid too. The replacement is written back to the field and a range
                        ' hint appears on the SQL editor. The count is stored without changing the
                        ' current selection.
                        Dim WeekDayCount As Integer = CInt(NewValue)
                        If (WeekDayCount < 1) OrElse (WeekDayCount > 7) Then
                            WeekDayCount = Me.m_WeekDayCount
                            If (WeekDayCount < 1) OrElse (WeekDayCount > 7) Then
                                WeekDayCount = 7
                            End If
                            EditItem.Properties.Item("SelectionTypeWeekCount").Value = WeekDayCount
                            Dim msg = GetCaptionByKey("BW2ValidRange")
                            EditItem.Host.Control("RTFSQLStatement").BalloonBox(msg, Me.m_txtTitleBW2Notification, "msgbox2")

                        End If
                        Me.m_WeekDayCount = WeekDayCount
                    Case "RememberSelection"
                        Me.m_RememberSelection = CBool(NewValue)
                    Case "RelatedCalendar"
                        m_RelatedCalendarNameFromLayout = CStr(NewValue)
                        m_RelatedCalendarName = m_RelatedCalendarNameFromLayout

                    ' InitializeRule checks the new statement and derives the date and ID columns
                    ' from it; data is reloaded only when the statement is usable.
                    Case "RuleSQLStatement"
                        Dim Rule As Rules.Rule = Me.SelectedRule
                        If Not Rule Is Nothing Then

                            Rule.m_SQL = CStr(NewValue)

                            If InitializeRule(Rule, EditItem) Then
                                RefreshData()
                            End If

                        End If
                    Case "RuleBold"

                        Dim Rule As Rules.Rule = Me.SelectedRule
                        If Not Rule Is Nothing Then
                            ' Nothing leaves the font as it is (UnDefined), True makes marked days
                            ' bold, and False forces them back to regular.
                            If NewValue Is Nothing Then
                                Rule.m_FontBold = TriState.UnDefined
                            ElseIf CType(NewValue, Boolean) = True Then
                                Rule.m_FontBold = TriState.Active
                            Else
                                Rule.m_FontBold = TriState.InActive
                            End If
                            RefreshData()
                        End If
                    Case "RuleBGColor"
                        Dim Rule As Rules.Rule = Me.SelectedRule
                        If Not Rule Is Nothing Then

                            Rule.m_BGColor = CType(NewValue, System.Drawing.Color)
                            RefreshData()

                        End If
                End Select
            End With
        End If
    End Sub
#End Region

#Region "OnRefreshData"
    ''' <summary>
    ''' Refresh the dataset.
    ''' </summary>
    Public Overrides Sub OnRefreshData()
        ' The base refresh runs first; then the rule marks are rebuilt from the database and the
        ' control is repainted.
        MyBase.OnRefreshData()
        If Not Me.m_IgnoreRefresh Then

            SetItems()
            Me.Refresh()
        End If

    End Sub
#End Region

#Region " Calendar Business Logic "

    ''' <summary>
    ''' Removes one item ID from every day cell of every panel, resetting a cell's style when no
    ''' items remain on it.
    ''' </summary>
    Private Sub ResetBItem(ByVal ItemID As Long)
        For j As Integer = 0 To m_DatePickerElements.Count - 1
            Dim tmpDateElement As Element = CType(m_DatePickerElements(j), Element)
            For d As Integer = 0 To tmpDateElement.m_Days.Count - 1
                Me.ResetItem(tmpDateElement, d, ItemID)
            Next
        Next
    End Sub

    ''' <summary>
    ''' Called by Calendar control when item was changed and calendar should be updated
    ''' </summary>
    Public Sub UpdateBItem(ByVal ItemID As Long, ByVal StartDate As Date, ByVal EndDate As Date, Optional ByVal Deleted As Boolean = False)
        ' Updates a single item without querying. Its old marks are removed, and unless it was
        ' deleted, its dates are marked again under each rule, from last to first. This stops at
        ' the first rule, counting from the end, that has no start column, and a missing end date
        ' marks only the start day. Nothing happens without a related calendar, in popup mode,
        ' without rules, or while refreshes are ignored.
        If Me.m_RelatedCalendarName = "" OrElse Me.IsPopUp OrElse Me.m_Rules.Count <= 0 OrElse m_IgnoreRefresh Then
            Return
        End If
        ' Clearing first keeps a moved item from staying on its old days.
        Me.ResetBItem(ItemID)

        If Deleted Then
            Return
        End If

        For i As Integer = m_Rules.Count - 1 To 0 Step -1
            Dim rule As Rules.Rule = m_Rules(i)

            Dim StartDateCol As String = rule.m_StartDateColumn
            Dim EndDateCol As String = rule.m_EndDateColumn

            If StartDateCol.Trim() = "" Then
                Exit For
            End If

            If EndDateCol.Trim() = "" Then
                SetItem(rule, ItemID, StartDate)
            Else
                If EndDate = DateTime.MinValue Then
                    SetItem(rule, ItemID, StartDate)
                Else
                    SetItem(rule, ItemID, StartDate, EndDate)

                End If
            End If
        Next
        Me.Refresh()
    End Sub


    ''' <summary>
    ''' When the clicked cell belongs to the previous or next month, the view scrolls one month that
    ''' way so that month gets its own panel. DayIndex moves to the same day number among that
    ''' panel's own days, and the returned panel is the one to use for the click.
    ''' m_JumpToLastNextMonth tells OnMouseUp to reload data.
    ''' </summary>
    Private Function CheckDayInNextLastMonth(ByVal Element As Element, ByVal Day As Element.Day, ByRef DayIndex As Integer) As Element
        Dim DeleteCachedValue As Boolean = False
        If Day.m_IsLastMonth Then
            Me.AddFirst()
            ' AddFirst inserts the new month at index 0 and AddLast appends it at the end, so
            ' these indexes pick the panel just created.
            Element = CType(m_DatePickerElements(0), Element) 'Set Element to the FirstMonth
            DeleteCachedValue = True
        ElseIf Day.m_IsNextMonth Then
            Me.AddLast()
            Element = CType(m_DatePickerElements(m_DatePickerElements.Count - 1), Element) 'Set Element to the Last Element
            DeleteCachedValue = True
        End If
        If DeleteCachedValue Then
            For i As Integer = 0 To Element.m_Days.Count - 1
                Dim CheckDayTmp As Element.Day = CType(Element.m_Days(i), Element.Day)
                If Not CheckDayTmp.m_IsNextMonth AndAlso Not CheckDayTmp.m_IsLastMonth AndAlso CheckDayTmp.m_DayOfMonth = Day.m_DayOfMonth Then
                    DayIndex = i
                    Exit For
                End If
            Next
            m_JumpToLastNextMonth = True
        End If
        Return Element
    End Function

    ''' <summary>
    ''' Reacts to the left button only. Arrow hits are checked before Enabled, so scrolling works on
    ''' a disabled control; they only set a flag for OnMouseUp. A week-number click selects from the
    ''' first cell of that panel whose week number matches, and a day click selects that day.
    ''' Week-number clicks are ignored while a popup value is pending or the selection type has its
    ''' zero value.
    ''' </summary>
    Protected Overrides Sub OnMouseDown(ByVal x As Integer, ByVal y As Integer, ByVal Buttons As System.Windows.Forms.MouseButtons)
        If Buttons <> Windows.Forms.MouseButtons.Left Then
            Return
        End If
        If Me.m_BackwardIconRectangle.Contains(x, y) Then
            m_ShowLastMonth = True
            Return
        End If
        If Me.m_ForwardIconRectangle.Contains(x, y) Then
            m_ShowNextMonth = True
            Return
        End If

        If Not Me.Enabled Then
            Return
        End If

        For i As Integer = 0 To m_DatePickerElements.Count - 1
            Dim Element As Element = CType(m_DatePickerElements(i), Element)

            If Not m_PopUpClicked AndAlso Element.m_WeeksOfYearRectangle.Contains(x, y) AndAlso Not Me.m_SelectionChoice = Nothing Then
                For j As Integer = 0 To Element.m_WeeksOfYear.Count - 1
                    Dim tmp As Element.Day = CType(Element.m_WeeksOfYear(j), Element.Day)
                    If tmp.m_Rectangle.Contains(x, y) Then
                        For i2 As Integer = 0 To Element.m_Days.Count - 1
                            Dim tmpDay As Element.Day = CType(Element.m_Days(i2), Element.Day)
                            If tmpDay.m_WeekOfYear = tmp.m_WeekOfYear Then
                                SelectSpan(Element, tmpDay, i2, True)
                                Return
                            End If
                        Next
                        Return
                    End If
                Next
            ElseIf Element.m_DaysRectangle.Contains(x, y) Then
                For j As Integer = 0 To Element.m_Days.Count - 1
                    Dim tmp As Element.Day = CType(Element.m_Days(j), Element.Day)
                    If tmp.m_Rectangle.Contains(x, y) Then
                        SelectSpan(Element, tmp, j, False)
                        Return
                    End If
                Next

            End If
        Next
    End Sub


    ''' <summary>
    ''' Widens the span while the button is down in Timespan mode, reacting only to the panel's own
    ''' days. The anchor and the hovered day are ordered into start and end, and the span is cut to
    ''' the maximum from the side that moved. With a maximum of 31, dragging forward 40 days keeps
    ''' the start and sets the end to start + 30. When the start has moved instead, it becomes end -
    ''' 30.
    ''' </summary>
    Protected Overrides Sub OnMouseMove(ByVal x As Integer, ByVal y As Integer)
        If Not Me.Enabled Then
            Return
        End If
        If Not Me.m_SelectionChoice = DaySelection.Timespan Then
            Return
        End If
        If Not Me.m_SelectionChanged Then
            Return
        End If

        For Each element As Element In m_DatePickerElements
            If element.m_DaysRectangle.Contains(x, y) Then
                For j As Integer = 0 To element.m_Days.Count - 1
                    Dim tmp As Element.Day = CType(element.m_Days.Item(j), Element.Day)
                    If tmp.m_Rectangle.Contains(x, y) AndAlso Not tmp.m_IsLastMonth AndAlso Not tmp.m_IsNextMonth Then
                        Dim MoveDate As New Date(element.m_Year, element.m_Month, tmp.m_DayOfMonth)
                        Dim oldStartDate As Date = Me.m_SelectionStartDate

                        Select Case Date.Compare(Me.m_MouseDownDate, MoveDate)
                            Case Is > 0 'MouseDown is later as date. earlier
                                m_SelectionStartDate = MoveDate
                                m_SelectionEndDate = m_MouseDownDate
                            Case Is < 0
                                m_SelectionStartDate = m_MouseDownDate
                                m_SelectionEndDate = MoveDate
                            Case 0
                                m_SelectionStartDate = MoveDate
                                m_SelectionEndDate = MoveDate
                        End Select
                        If Me.SelectedDaysCount >= Me.m_SelectionMaxDaysCount Then
                            If oldStartDate.CompareTo(Me.m_SelectionStartDate) <> 0 Then
                                Me.m_SelectionStartDate = Me.m_SelectionEndDate.AddDays(-(Me.m_SelectionMaxDaysCount - 1))
                            Else
                                Me.m_SelectionEndDate = Me.m_SelectionStartDate.AddDays(Me.m_SelectionMaxDaysCount - 1)
                            End If
                        End If
                        Me.Refresh()
                        Return
                    End If

                Next
            End If
        Next


    End Sub


    ''' <summary>
    ''' Finishes a click in this order of precedence. A pending arrow scroll scrolls and reloads,
    ''' with no selection event. A popup pick raises PopUpClick with the selected day plus the old
    ''' time of day and clears the popup value. A month jump reloads. Except after a scroll,
    ''' ChangeSelection then reports any flagged selection change.
    ''' </summary>
    Protected Overrides Sub OnMouseUp(ByVal x As Integer, ByVal y As Integer)

        If m_ShowLastMonth Then
            m_ShowLastMonth = False
            Me.AddFirst()
            Me.RefreshData()
            Return
        ElseIf m_ShowNextMonth Then
            m_ShowNextMonth = False
            Me.AddLast()
            Me.RefreshData()
            Return
        ElseIf m_PopUpClicked Then
            Dim tmpDate As Date = Me.m_SelectionStartDate.AddTicks(m_PopUpValue.TimeOfDay.Ticks)
            m_PopUpClicked = False
            m_PopUpValue = Nothing
            Me.Refresh()
            RaiseEvent PopUpClick(tmpDate)

        ElseIf m_JumpToLastNextMonth Then
            m_JumpToLastNextMonth = False
            Me.RefreshData()
        End If
        ChangeSelection()
    End Sub

    ''' <summary>
    ''' Empties the selection by setting the start to Date.MinValue, which IsSelectionEmpty treats
    ''' as empty, and clears the popup value; no event is raised.
    ''' </summary>
    Private Sub m_PopUpButtonClear_Click(ByVal sender As OblaTec.BW2Browser.Forms.Control) Handles m_PopUpButtonClear.Click
        Me.m_SelectionStartDate = Nothing
        Me.m_PopUpValue = Me.m_SelectionStartDate
    End Sub
    ''' <summary>
    ''' Selects today and raises PopUpClick with today's date plus the time of day of the current
    ''' popup value.
    ''' </summary>
    Private Sub m_PopUpButtonToday_Click(ByVal sender As OblaTec.BW2Browser.Forms.Control) Handles m_PopUpButtonToday.Click
        Dim tmpDate As Date = Date.Today.AddTicks(m_PopUpValue.TimeOfDay.Ticks)
        Me.m_SelectionStartDate = Date.Today
        Me.m_SelectionEndDate = Date.Today
        m_PopUpValue = Nothing
        Me.Refresh()
        RaiseEvent PopUpClick(tmpDate)

    End Sub
#End Region

    ''' <summary>
    ''' Packs the selection into a SelectionChanged argument for the container; errors from handlers
    ''' are ignored.
    ''' </summary>
    Private Sub RaiseControlEvent(ByVal StartDate As Date, ByVal EndDate As Date, ByVal ClickedDate As Date, ByVal TimeSpan As Integer)

        On Error Resume Next
        Dim Args As New SelectionChanged
        Args.StartDate = StartDate
        Args.EndDate = EndDate
        Args.Timespan = TimeSpan
        Args.ClickedDate = ClickedDate
        Me.Container.RaiseControlEvent(Me, Args)

    End Sub

    ''' <summary>
    ''' Lets handlers rewrite the statement before it runs. Nothing or an exception leaves an empty
    ''' statement, which GetRuleTable does not execute.
    ''' </summary>
    Private Sub RaiseBeforeRefreshingData(ByRef SQL As String)
        Try
            Dim args As New BeforeRefreshingData
            args.SQLStatement = SQL
            Me.Container.RaiseControlEvent(Me, args)
            SQL = If(args.SQLStatement, "")
        Catch ex As Exception
            SQL = ""
            Me.m_Portal.Trace.Log(ex, Me)
        End Try
    End Sub

    ''' <summary>
    ''' Lets handlers inspect or replace the loaded table. If that fails, the error is logged and an
    ''' empty Table takes its place.
    ''' </summary>
    Private Sub RaiseRefreshingData(ByRef Table As Table, ByVal StartDateColumn As String, ByVal EndDateColumn As String, ByVal IDColumn As String)
        Try
            Dim args As New RefreshingData
            args.Table = Table
            args.StartDateColumn = StartDateColumn
            args.EndDateColumn = EndDateColumn
            args.IDColumn = IDColumn
            Me.Container.RaiseControlEvent(Me, args)
            Table = args.Table
        Catch ex As Exception
            Dim err As String = Me.GetCaptionByKey("GridCouldNotLoadData") 'Error accessing data
            Table = New Table()
            Me.m_Portal.Trace.Log(err & ": " & ex.Message, Me)
        End Try
    End Sub
    ''' <summary>
    ''' Errors while showing the message are ignored.
    ''' </summary>
    Private Sub ShowInvalidValueMessage()
        Try
            Me.Container.BusinessItem.ShowInformation(Of IInteractive)(Me.GetCaptionByKey("BW2PropertyInvalidValuePrompt"), "BW2PropertyInvalidValueTitle")
        Catch
        End Try
    End Sub
#Region " Calendar Methods "
    ''' <summary>
    ''' Event argument raised before a rule query; the statement is stored under its name in the
    ''' base argument's values.
    ''' </summary>
    Public Class BeforeRefreshingData
        Inherits OblaTec.BW2Browser.Forms.ControlEventArg
        Public Property [SQLStatement]() As String
            Get
                Return CType(Me("SQLStatement"), String)
            End Get
            Set(ByVal value As String)
                Me("SQLStatement") = value
            End Set
        End Property
        Public Sub New()
            MyBase.New("BeforeRefreshingData")
        End Sub
    End Class
    ''' <summary>
    ''' Event argument raised after a rule query, carrying the table and the column names that were
    ''' used.
    ''' </summary>
    Public Class RefreshingData
        Inherits OblaTec.BW2Browser.Forms.ControlEventArg
        Public Property [Table]() As Table
            Get
                Return CType(Me("Table"), Table)
            End Get
            Set(ByVal value As Table)
                Me("Table") = value
            End Set
        End Property
        Public Property [StartDateColumn]() As String
            Get
                Return CType(Me("StartDateColumn"), String)
            End Get
            Set(ByVal value As String)
                Me("StartDateColumn") = value
            End Set
        End Property
        Public Property [EndDateColumn]() As String
            Get
                Return CType(Me("EndDateColumn"), String)
            End Get
            Set(ByVal value As String)
                Me("EndDateColumn") = value
            End Set
        End Property
        Public Property [IDColumn]() As String
            Get
                Return CType(Me("IDColumn"), String)
            End Get
            Set(ByVal value As String)
                Me("IDColumn") = value
            End Set
        End Property
        Public Sub New()
            MyBase.New("RefreshingData")
        End Sub
    End Class
    ''' <summary>
    ''' Event argument for a selection change; Timespan holds the inclusive number of selected days.
    ''' </summary>
    Public Class SelectionChanged
        Inherits OblaTec.BW2Browser.Forms.ControlEventArg
        Public Property [StartDate]() As Date
            Get
                Return CDate(Me("StartDate"))
            End Get
            Set(ByVal value As Date)
                Me("StartDate") = value
            End Set
        End Property
        Public Property [EndDate]() As Date
            Get
                Return CDate(Me("EndDate"))
            End Get
            Set(ByVal value As Date)
                Me("EndDate") = value
            End Set
        End Property
        Public Property ClickedDate() As Date
            Get
                Return CDate(Me("ClickedDate"))
            End Get
            Set(ByVal value As Date)
                Me("ClickedDate") = value
            End Set
        End Property
        Public Property [Timespan]() As Integer
            Get
                Return CInt(Me("Timespan"))
            End Get
            Set(ByVal value As Integer)
                Me("Timespan") = value
            End Set
        End Property

        Public Sub New()
            MyBase.New("SelectionChanged")
        End Sub
    End Class
#End Region

#Region "Private Methods"

#Region " Region Element "
    ''' <summary>
    ''' One month panel. m_Days holds its cells in grid order: leading previous-month days (only
    ''' while IsFirst), the month's own days, then trailing next-month days (only while IsLast).
    ''' m_WeeksOfYear holds one entry per grid row with its week number and rectangle. Day is a
    ''' structure, so every change to a cell must be written back into the list, as
    ''' SetDaysRectangles, ApplyOnDay and ResetItem do.
    ''' </summary>
    Friend Class Element
        Implements IDisposable
        ''' <summary>
        ''' One cell. m_DayOfWeek runs from 0 for Monday to 6 for Sunday, and m_WeekOfMonth is the
        ''' grid row. m_Items holds the IDs of rule rows marking the cell, each ID used as both key
        ''' and value.
        ''' </summary>
        Friend Structure Day
            Friend m_Rectangle As Rectangle
            Friend m_DayOfMonth As Integer
            Friend m_DayOfWeek As Integer
            Friend m_WeekOfMonth As Integer
            Friend m_WeekOfYear As Integer
            Friend m_IsLastMonth As Boolean
            Friend m_IsNextMonth As Boolean
            Friend m_IsToday As Boolean
            Friend m_Items As Hashtable
            Friend Style As DayStyle
        End Structure
        Friend Structure DayStyle
            Friend m_FontStyle As FontStyle
            Friend m_BGBrush As SolidBrush
        End Structure
        ''' <summary>
        ''' Today's cell and its index in m_Days, recorded while the cells are built.
        ''' </summary>
        Friend Structure TodayInfo
            Friend DayIndex As Integer
            Friend Day As Element.Day
        End Structure
        Private m_TodayInfo As TodayInfo
        Private m_IsFirst As Boolean = False
        Private m_IsLast As Boolean = False
        ''' <summary>
        ''' Number of leading and trailing cells, used to remove exactly those when IsFirst or
        ''' IsLast is cleared.
        ''' </summary>
        Private m_LastMonthDaysCount As Integer = 0
        Private m_NextMonthDaysCount As Integer = 0
        Friend m_Days As ArrayList
        Friend m_WeeksOfYear As ArrayList
        Friend m_DaysRectangle As Rectangle
        Friend m_HeaderRectangle As Rectangle
        Friend m_Rectangle As Rectangle
        Friend m_WeeksOfYearRectangle As Rectangle
        Friend m_Year As Integer
        Friend m_Month As Integer
        ''' <summary>
        ''' Column of the 1st: 0 for Monday to 6 for Sunday.
        ''' </summary>
        Friend m_FirstDayOfWeek As Integer = 0
        Friend m_DaysInMonth As Integer = 0
        ''' <summary>
        ''' Builds only the month's own days; the leading and trailing cells come when IsFirst or
        ''' IsLast is set. A month starting on Sunday gives DayOfWeek 0, and 0 minus 1 is -1, which
        ''' maps to column 6.
        ''' </summary>
        Public Sub New(ByVal Year As Integer, ByVal Month As Integer)
            m_Year = Year
            m_Month = Month
            m_DaysInMonth = Date.DaysInMonth(Year, Month)
            Dim HeaderDate As Date
            Try
                HeaderDate = Me.GetHeaderAsDate()
                m_FirstDayOfWeek = CInt(HeaderDate.DayOfWeek) - 1
                If m_FirstDayOfWeek = -1 Then
                    m_FirstDayOfWeek = 6
                End If
            Finally
                HeaderDate = Nothing
            End Try

            m_Days = New ArrayList

            m_WeeksOfYear = New ArrayList
            SetActualMonthDays()
        End Sub
        ''' <summary>
        ''' Disposes the rule brushes of all cells; errors are ignored.
        ''' </summary>
        Public Sub Dispose() Implements System.IDisposable.Dispose
            'do not change
            On Error Resume Next

            'Main Attributes
            m_DaysRectangle = Nothing
            m_HeaderRectangle = Nothing
            m_Rectangle = Nothing

            For i As Integer = 0 To m_Days.Count - 1
                Dim dayStyle As DayStyle = CType(m_Days(i), Day).Style
                If dayStyle.m_BGBrush Is Nothing = False Then
                    dayStyle.m_BGBrush.Dispose()
                    dayStyle.m_BGBrush = Nothing
                End If
            Next
            m_Days.Clear()
            m_Days = Nothing

            m_WeeksOfYear.Clear()
            m_WeeksOfYear = Nothing

        End Sub

        ''' <summary>
        ''' Setting True adds the trailing cells if they are not there yet. Setting False removes
        ''' them from the end of m_Days together with the week rows flagged as next month.
        ''' </summary>
        Friend Property [IsLast]() As Boolean
            Get
                Return m_IsLast
            End Get
            Set(ByVal value As Boolean)
                If m_IsLast <> value Then
                    m_IsLast = value
                    If m_IsLast Then
                        If Me.m_NextMonthDaysCount <= 0 Then
                            SetNextMonthDays()
                        End If
                    Else
                        If m_NextMonthDaysCount > 0 Then
                            m_Days.RemoveRange(m_Days.Count - m_NextMonthDaysCount, m_NextMonthDaysCount)
                            m_NextMonthDaysCount = 0
                            Dim ToDeleteList As New List(Of Day)
                            For i As Integer = 0 To m_WeeksOfYear.Count - 1
                                Dim tmp As Day = CType(m_WeeksOfYear(i), Day)
                                If tmp.m_IsNextMonth Then
                                    ToDeleteList.Add(tmp)
                                End If
                            Next
                            For Each toDelete As Day In ToDeleteList
                                m_WeeksOfYear.Remove(toDelete)
                            Next

                        End If
                    End If

                End If
            End Set
        End Property


        ''' <summary>
        ''' Setting True adds the leading cells if they are not there yet, and setting False removes
        ''' them from the start of m_Days. Leading cells add no week rows, because they share the
        ''' first row.
        ''' </summary>
        Friend Property [IsFirst]() As Boolean
            Get
                Return m_IsFirst
            End Get
            Set(ByVal value As Boolean)
                If m_IsFirst <> value Then
                    m_IsFirst = value
                    If m_IsFirst Then
                        If Me.m_LastMonthDaysCount <= 0 Then
                            SetLastMonthDays()
                        End If
                    Else
                        If m_LastMonthDaysCount > 0 Then
                            m_Days.RemoveRange(0, m_LastMonthDaysCount)
                            m_LastMonthDaysCount = 0
                        End If
                    End If

                End If
            End Set
        End Property

        Friend Function GetTodayInfo() As TodayInfo
            Return m_TodayInfo
        End Function


        ''' <summary>
        ''' Uses the current culture's week rule and first weekday, so week numbers follow the
        ''' culture even though the grid always starts on Monday.
        ''' </summary>
        Private Function GetWeekOfYear(ByVal Year As Integer, ByVal Month As Integer, ByVal Day As Integer) As Integer
            Dim info As System.Globalization.CultureInfo = Globalization.CultureInfo.CurrentCulture
            Return info.Calendar.GetWeekOfYear(New DateTime(Year, Month, Day), info.DateTimeFormat.CalendarWeekRule, info.DateTimeFormat.FirstDayOfWeek)
        End Function

        Friend Function GetHeaderAsDate() As Date
            Return New Date(m_Year, m_Month, 1)
        End Function

        ''' <summary>
        ''' Adds as many cells from the end of the previous month as there are columns before the
        ''' 1st. For a month starting on Thursday (column 3) after a 30-day month, days 28, 29 and
        ''' 30 go to indexes 0 to 2. All get the week number of the first of them and row 4 (28 \ 7
        ''' up to 31 \ 7 is 4), which never equals row 0 of the own days.
        ''' </summary>
        Private Sub SetLastMonthDays()
            If m_FirstDayOfWeek <= 0 Then
                Return
            End If
            Dim HeaderDate As Date = Me.GetHeaderAsDate.AddMonths(-1)
            Dim noDaysInMonth As Integer = Date.DaysInMonth(HeaderDate.Year, HeaderDate.Month)
            Dim startDayLastMonth As Integer = noDaysInMonth - (m_FirstDayOfWeek - 1)


            Dim weekOfYearLastMonth As Integer = GetWeekOfYear(HeaderDate.Year, HeaderDate.Month, startDayLastMonth)
            Dim weekOfMonth As Integer = noDaysInMonth \ 7
            Dim idx As Integer = 0
            Dim weekOfYearListTmp As New Day()
            For i As Integer = startDayLastMonth To noDaysInMonth
                weekOfYearListTmp.m_Items = New Hashtable()
                weekOfYearListTmp.m_DayOfMonth = i
                weekOfYearListTmp.m_WeekOfMonth = weekOfMonth
                weekOfYearListTmp.m_WeekOfYear = weekOfYearLastMonth
                Dim dayOfWeek = CInt(New Date(HeaderDate.Year, HeaderDate.Month, weekOfYearListTmp.m_DayOfMonth).DayOfWeek) - 1
                If dayOfWeek = -1 Then
                    dayOfWeek = 6
                End If
                weekOfYearListTmp.m_DayOfWeek = dayOfWeek
                weekOfYearListTmp.m_IsLastMonth = True

                weekOfYearListTmp.m_IsToday = False
                If HeaderDate.Year = Today.Year AndAlso
                    HeaderDate.Month = Today.Month AndAlso
                    i = Today.Day Then
                    weekOfYearListTmp.m_IsToday = True
                    m_TodayInfo.Day = weekOfYearListTmp
                    m_TodayInfo.DayIndex = idx
                End If
                m_LastMonthDaysCount += 1

                ' Inserting at a growing index keeps the previous-month days in ascending order
                ' ahead of the own days.
                m_Days.Insert(idx, weekOfYearListTmp)
                idx += 1
            Next

        End Sub

        ''' <summary>
        ''' Fills the grid up to 42 cells, six rows of seven. When the panel is not first, the blank
        ''' columns before the 1st count against that total, so the grid still ends after six rows.
        ''' A 31-day month starting on Wednesday (column 2) gets 42 - 2 - 31 = 9 trailing cells.
        ''' Trailing rows are numbered from 0 again, so they never share m_WeekOfMonth with the
        ''' month's last row, which is at least row 3.
        ''' </summary>
        Private Sub SetNextMonthDays()
            Dim maxSetDates As Integer = 7 * 6 'count of weeks by count of days a week
            If Not m_IsFirst AndAlso m_FirstDayOfWeek <> 0 Then
                maxSetDates -= m_FirstDayOfWeek
            End If
            Dim maxWeekDays As Integer = 7

            Dim tmpDay As Integer = 1

            Dim tmpDate As Date = Me.GetHeaderAsDate.AddMonths(1)

            Dim weekTmp As New Day()
            Dim tmp As New Day()
            ' Weekday of the month's last day as 1 for Monday to 7 for Sunday, which is also the
            ' 0-based column of the next cell. A month ending on Sunday starts its trailing days
            ' on a new row.
            Dim dayOfWeek As Integer = CInt(New Date(m_Year, m_Month, m_DaysInMonth).DayOfWeek())
            If dayOfWeek = 0 Then
                dayOfWeek = 7
            End If

            For week As Integer = 0 To 5 'max 6 weeks
                Dim weekYear As Integer = GetWeekOfYear(tmpDate.Year, tmpDate.Month, tmpDay)


                ' A week row is added only for rows that begin with trailing days; the first
                ' partial row already has its entry from the own days.
                If Me.m_WeeksOfYear.Count < 6 AndAlso dayOfWeek = 0 Then
                    weekTmp.m_WeekOfMonth = week
                    weekTmp.m_WeekOfYear = weekYear
                    weekTmp.m_IsNextMonth = True
                    m_WeeksOfYear.Add(weekTmp)
                End If

                For i As Integer = dayOfWeek To maxWeekDays - 1 'day of week
                    If m_Days.Count >= maxSetDates Then
                        Return
                    End If

                    ' Each cell gets its own Hashtable; otherwise the structure copies added to
                    ' the list would share one table.
                    tmp.m_Items = New Hashtable()
                    tmp.m_DayOfMonth = tmpDay
                    tmp.m_WeekOfMonth = week
                    tmp.m_WeekOfYear = weekYear
                    tmp.m_DayOfWeek = i
                    tmp.m_IsNextMonth = True

                    tmp.m_IsToday = False
                    If tmpDate.Year = Today.Year AndAlso
                        tmpDate.Month = Today.Month AndAlso
                        tmpDay = Today.Day Then

                        tmp.m_IsToday = True
                        m_TodayInfo.Day = tmp
                    End If

                    tmpDay += 1
                    m_NextMonthDaysCount += 1
                    Dim newIdx As Integer = m_Days.Add(tmp)
                    If tmp.m_IsToday Then
                        m_TodayInfo.DayIndex = newIdx
                    End If
                Next
                dayOfWeek = 0

            Next


        End Sub

        ''' <summary>
        ''' Lays out the own days starting at column m_FirstDayOfWeek and stops after the last day
        ''' of the month. Each grid row gets a week-row entry with the week number of its first own
        ''' day.
        ''' </summary>
        Private Sub SetActualMonthDays()

            Dim maxWeekDays As Integer = 7


            Dim tmpDay As Integer = 1
            Dim dayOfWeekDummy As Integer = m_FirstDayOfWeek
            Dim weekOfMonthDummy As Integer = 0
            Dim weekOfYear As Integer
            Dim WeekYearList As New Day()
            Dim tmp As New Day()
            For week As Integer = 0 To 5 'max 6 weeks
                weekOfYear = GetWeekOfYear(m_Year, m_Month, tmpDay)
                WeekYearList.m_WeekOfMonth = weekOfMonthDummy
                WeekYearList.m_WeekOfYear = weekOfYear
                m_WeeksOfYear.Add(WeekYearList)

                For i As Integer = dayOfWeekDummy To maxWeekDays - 1 'day of week
                    tmp.m_Items = New Hashtable()
                    tmp.m_DayOfMonth = tmpDay
                    tmp.m_WeekOfMonth = weekOfMonthDummy
                    tmp.m_WeekOfYear = weekOfYear
                    tmp.m_DayOfWeek = i

                    tmp.m_IsToday = False
                    If m_Year = Today.Year AndAlso
                        m_Month = Today.Month AndAlso
                        tmpDay = Today.Day Then
                        tmp.m_IsToday = True
                        m_TodayInfo.Day = tmp
                    End If

                    tmpDay += 1

                    Dim newIdx As Integer = m_Days.Add(tmp)
                    If tmp.m_IsToday Then
                        m_TodayInfo.DayIndex = newIdx
                    End If
                    If tmpDay > m_DaysInMonth Then
                        Exit For
                    End If
                Next

                If tmpDay > m_DaysInMonth Then
                    Exit For
                End If
                dayOfWeekDummy = 0
                weekOfMonthDummy += 1

            Next

        End Sub
    End Class
#End Region


#Region " Region Rules "
    ''' <summary>
    ''' Ordered collection of highlight rules, with lookup by internal name and the moves used by
    ''' the editor's list.
    ''' </summary>
    Friend Class Rules
        Implements IDisposable
        ''' <summary>
        ''' Which part of a panel ApplyOnDay looks at: own days, leading days or trailing days.
        ''' </summary>
        Enum ApplyOn As Byte
            ActualMonth = 0
            PreviousMonth = 1
            NextMonth = 2
        End Enum
        Friend m_Rules As ArrayList
        Public Sub New()
            m_Rules = New ArrayList
        End Sub
        Public Sub Dispose() Implements System.IDisposable.Dispose
            DisposeRules()
            m_Rules = Nothing
        End Sub
        Private Sub DisposeRules()
            For i As Integer = 0 To m_Rules.Count - 1
                CType(m_Rules(i), Rules.Rule).Dispose()
            Next
            m_Rules.Clear()
        End Sub

        Friend Sub Clear()
            DisposeRules()
        End Sub
        ''' <summary>
        ''' Proposes "Rule_" plus the rule count. If that name is taken, it searches downward for a
        ''' free number, and once below 0 it searches upward from count + 1. With Rule_1 and Rule_2
        ''' present, Rule_2 and Rule_1 are taken, so Rule_0 is returned.
        ''' </summary>
        Friend Function CreateInternalName() As String
            Dim noOfRules As Integer = m_Rules.Count
            Dim InternalName As String = "Rule_" & noOfRules
            Dim SearchLower As Boolean = False

            If Me.Exists(InternalName) Then

                If noOfRules > 0 Then
                    SearchLower = True
                End If

                Do While Me.Exists(InternalName)

                    If SearchLower Then 'method search lower part at first for free number
                        noOfRules -= 1
                    Else
                        noOfRules += 1
                    End If

                    If noOfRules < 0 Then
                        noOfRules = m_Rules.Count + 1
                        SearchLower = False
                    End If

                    InternalName = "Rule_" & noOfRules
                Loop
            End If

            Return InternalName

        End Function

        Friend ReadOnly Property Count() As Integer
            Get
                Return m_Rules.Count
            End Get
        End Property
        Friend Overloads Sub Add(ByVal Rule As Rule)
            m_Rules.Add(Rule)
        End Sub
        ''' <summary>
        ''' Creates an empty rule named by the list item key. It is inserted at AtIndex, or appended
        ''' when AtIndex is -1 or past the end.
        ''' </summary>
        Friend Overloads Sub Add(ByVal Item As OblaTec.BW2Browser.Tools.ListItem, Optional ByVal AtIndex As Integer = -1)
            Dim Rule As New Rule()
            If AtIndex >= m_Rules.Count Then
                AtIndex = -1
            End If

            Rule.m_InternalName = CStr(Item.Key)
            If AtIndex = -1 Then
                m_Rules.Add(Rule)
            Else
                m_Rules.Insert(AtIndex, Rule)
            End If

        End Sub

        ''' <summary>
        ''' An unknown name looks up Nothing, which ArrayList.Remove ignores.
        ''' </summary>
        Friend Sub Remove(ByVal InternalName As String)
            Me.m_Rules.Remove(Me.Item(InternalName))
        End Sub
        Private Function Exists(ByVal InternalName As String) As Boolean
            For Each itm As Rule In m_Rules
                If itm.m_InternalName = InternalName Then
                    Return True
                End If
            Next
            Return False
        End Function

        ''' <summary>
        ''' Returns Nothing for an index out of range.
        ''' </summary>
        Default Friend ReadOnly Property Item(ByVal Index As Integer) As Rule
            Get
                If Index < 0 OrElse Index >= m_Rules.Count Then
                    Return Nothing
                End If
                Return CType(m_Rules(Index), Rule)
            End Get
        End Property
        Default Friend ReadOnly Property Item(ByVal InternalName As String) As Rule
            Get
                For Each Rule As Rules.Rule In m_Rules
                    If Rule.m_InternalName = InternalName Then
                        Return Rule

                    End If
                Next
                Return Nothing
            End Get
        End Property
        ''' <summary>
        ''' Swaps the rule with its neighbour above; the first rule stays where it is.
        ''' </summary>
        Friend Sub MoveUp(ByVal InternalName As String)
            Dim Rule As Rule = Item(InternalName)
            Dim Idx As Integer = m_Rules.IndexOf(Rule)
            If Idx > 0 Then
                Dim Idx2 As Integer = Idx - 1
                Dim Rule2 As Rule = CType(m_Rules(Idx2), Rule)

                m_Rules(Idx) = Rule2
                m_Rules(Idx2) = Rule
            End If
        End Sub

        Friend Sub MoveDown(ByVal InternalName As String)
            Dim Rule As Rule = Item(InternalName)
            Dim Idx As Integer = m_Rules.IndexOf(Rule)

            If Idx < m_Rules.Count - 1 Then
                Dim Idx2 As Integer = Idx + 1
                Dim Rule2 As Rule = CType(m_Rules(Idx2), Rule)

                m_Rules(Idx) = Rule2
                m_Rules(Idx2) = Rule

            End If

        End Sub


        ''' <summary>
        ''' One rule: the SQL run for the visible range, the date columns taken from its result, an
        ''' optional ID column, and the style applied to matching days.
        ''' </summary>
        Friend Class Rule
            Implements IDisposable
            Friend m_InternalName As String = ""
            Friend m_SQL As String = ""
            Friend m_IDColumn As String = ""
            Friend m_StartDateColumn As String = ""
            Friend m_EndDateColumn As String = ""
            Friend m_BGColor As Color = Color.Empty
            Friend m_FontBold As TriState = TriState.UnDefined
            Public Sub New()
            End Sub
            Public Sub Dispose() Implements System.IDisposable.Dispose
                m_BGColor = Nothing
            End Sub
        End Class
    End Class
#End Region

#Region " ListBox Events "

    ''' <summary>
    ''' Called when the editor list adds a row; without an item, a unique name is created. The rule
    ''' is inserted after the selected row, or at the start when no row is selected, or appended
    ''' while there are no rules. The editor then shows the new rule, or the first row when nothing
    ''' is selected.
    ''' </summary>
    Private Sub m_RulesList_OnAddItem(ByRef Item As OblaTec.BW2Browser.Tools.ListItem) Handles m_RulesList.OnAddItem
        If Item Is Nothing Then
            Dim InternalName As String = Me.m_Rules.CreateInternalName()
            Item = New OblaTec.BW2Browser.Tools.ListItem(InternalName, InternalName, Me.m_RulesList.abf)
        End If
        Dim idx As Integer = CInt(Array.IndexOf(Me.m_RulesList.abf.m_Items, Me.m_RulesList.abf.SelectedItem) + 1)

        Me.m_Rules.Add(Item, idx)

        Try

            Me.m_IgnoreChanges = True
            Dim selectItemKey As String = CStr(Item.Key)

            If Me.m_RulesList.abf.SelectedItem Is Nothing AndAlso Me.m_RulesList.abf.Count > 0 Then
                Me.m_RulesList.abf.Item(0).Selected = True
                selectItemKey = CStr(Me.m_RulesList.abf.Item(0).Key)
            End If

            Me.SetRule(Me.m_EditItem, Me.m_Rules.Item(selectItemKey))

        Finally
            Me.m_IgnoreChanges = False
        End Try

    End Sub

    ''' <summary>
    ''' Drops the rule of the removed row and shows the selected rule, or the first one, or clears
    ''' the fields when no rows remain.
    ''' </summary>
    Private Sub m_RulesList_AfterRemoveItem(ByVal Item As OblaTec.BW2Browser.Tools.ListItem) Handles m_RulesList.AfterRemoveItem
        Me.m_Rules.Remove(CStr(Item.Key))
        Try

            Me.m_IgnoreChanges = True
            Dim ruleItem As OblaTec.BW2Browser.Tools.ListItem = Me.m_RulesList.abf.SelectedItem
            If ruleItem Is Nothing Then
                If Me.m_RulesList.abf.Count > 0 Then
                    Me.m_RulesList.abf.Item(0).Selected = True
                    ruleItem = Me.m_RulesList.abf.Item(0)
                    Me.SetRule(Me.m_EditItem, Me.m_Rules.Item(CStr(ruleItem.Key)))
                Else
                    Me.SetRule(Me.m_EditItem, Nothing)
                End If
            Else

                Me.SetRule(Me.m_EditItem, Me.m_Rules.Item(CStr(ruleItem.Key)))
            End If
        Finally
            Me.m_IgnoreChanges = False
        End Try
        Me.Refresh()

    End Sub
    ''' <summary>
    ''' Keeps m_Rules in list order and reloads, because the order decides which rule's style wins
    ''' on shared days.
    ''' </summary>
    Private Sub m_RulesList_OnMovedDown(ByVal Item As OblaTec.BW2Browser.Tools.ListItem) Handles m_RulesList.OnMovedDown
        Me.m_Rules.MoveDown(CStr(Item.Key))
        Me.RefreshData()
    End Sub

    Private Sub m_RulesList_OnMovedUp(ByVal Item As OblaTec.BW2Browser.Tools.ListItem) Handles m_RulesList.OnMovedUp
        Me.m_Rules.MoveUp(CStr(Item.Key))
        Me.RefreshData()
    End Sub


    ''' <summary>
    ''' Rule of the selected list row; OnFillEditProperties must have bound m_RulesList first.
    ''' </summary>
    Friend ReadOnly Property SelectedRule() As Rules.Rule
        Get
            Dim selectedItem As OblaTec.BW2Browser.Tools.ListItem = Me.m_RulesList.abf.SelectedItem

            If selectedItem Is Nothing Then
                Return Nothing
            End If
            Return Me.m_Rules.Item(CStr(selectedItem.Key))
        End Get
    End Property

    ''' <summary>
    ''' List entries use the internal name as both key and text.
    ''' </summary>
    Private Function GetRuleListItems() As OblaTec.BW2Browser.Tools.ListItems
        Dim items As New OblaTec.BW2Browser.Tools.ListItems(False)


        For Each rule As Rules.Rule In Me.m_Rules.m_Rules

            items.Add(rule.m_InternalName, rule.m_InternalName)


        Next
        Return items
    End Function
#End Region

#Region "DesignControls"
    ''' <summary>
    ''' Shows a rule in the editor fields under the echo guard. The color and bold inputs are
    ''' enabled only for a rule with a non-blank SQL statement, and with no rule all fields are
    ''' cleared.
    ''' </summary>
    Friend Sub SetRule(ByVal EditItem As BusinessItem, ByVal Rule As Rules.Rule)
        Try
            Me.m_IgnoreChanges = True
            With EditItem
                If Rule Is Nothing Then
                    .Properties.Item("RuleSQLStatement").Value = Nothing
                    .Properties.Item("RuleBGColor").Value = Nothing
                    .Host.Control("InputRuleBGColor").Enabled = False
                    .Properties.Item("RuleBold").Value = Nothing
                    .Host.Control("InputRuleBold").Enabled = False
                Else

                    .Properties.Item("RuleSQLStatement").Value = Rule.m_SQL
                    .Properties.Item("RuleBGColor").Value = CObj(Rule.m_BGColor)


                    ' Maps TriState to the three states of the bold field: UnDefined to Nothing,
                    ' Active to True, InActive to False.
                    If Rule.m_FontBold = TriState.UnDefined Then
                        .Properties.Item("RuleBold").Value = Nothing
                    ElseIf Rule.m_FontBold = TriState.Active Then
                        .Properties.Item("RuleBold").Value = CObj(True)
                    Else
                        .Properties.Item("RuleBold").Value = CObj(False)
                    End If

                    If Rule.m_SQL.Trim() = "" Then
                        .Host.Control("InputRuleBGColor").Enabled = False
                        .Host.Control("InputRuleBold").Enabled = False
                    Else
                        .Host.Control("InputRuleBGColor").Enabled = True
                        .Host.Control("InputRuleBold").Enabled = True
                    End If

                End If
            End With
        Finally
            Me.m_IgnoreChanges = False
        End Try
    End Sub
#End Region

#Region " Calendar Functions "
    ''' <summary>
    ''' With OfActualMonth, returns the last day of the last panel's month. Otherwise it returns the
    ''' date of the last panel's final cell, in the next month. The last panel always fills 42 cells
    ''' while its month plus blank columns takes at most 37, so that cell is a trailing day. Returns
    ''' Date.MinValue with no panels or when the last panel is not flagged last.
    ''' </summary>
    Private Function GetLastVisibleDate(Optional ByVal OfActualMonth As Boolean = False) As Date
        If m_DatePickerElements.Count <= 0 Then
            Return Date.MinValue
        End If
        Dim Element As Element = CType(m_DatePickerElements(m_DatePickerElements.Count - 1), Element)
        If OfActualMonth Then
            Return Element.GetHeaderAsDate().AddDays(Element.m_DaysInMonth - 1)
        ElseIf Element.IsLast Then
            Dim LastMonthDate As New Date(Element.m_Year, Element.m_Month, Element.m_DaysInMonth)
            Dim LastDay As Integer = CType(Element.m_Days(Element.m_Days.Count - 1), Element.Day).m_DayOfMonth
            LastMonthDate = LastMonthDate.AddMonths(1)
            Return New Date(LastMonthDate.Year, LastMonthDate.Month, LastDay)
        Else
            Return Date.MinValue
        End If
    End Function

    ''' <summary>
    ''' With OfActualMonth, returns the 1st of the first panel's month. Otherwise it returns the
    ''' first panel's first cell: the 1st itself when the month starts on Monday, or else the
    ''' leading day in the month before.
    ''' </summary>
    Private Function GetFirstVisibleDate(Optional ByVal OfActualMonth As Boolean = False) As Date
        If m_DatePickerElements.Count <= 0 Then
            Return Date.MinValue
        End If
        Dim Element As Element = CType(m_DatePickerElements(0), Element)
        If OfActualMonth Then
            Return Element.GetHeaderAsDate()
        Else
            With Element
                If .IsFirst Then
                    If Not CType(.m_Days(0), Element.Day).m_IsLastMonth Then
                        Return .GetHeaderAsDate()
                    End If
                    Dim FirstMonthDate As New Date(.m_Year, .m_Month, .m_DaysInMonth)
                    Dim FirstDay As Integer = CType(.m_Days(0), Element.Day).m_DayOfMonth
                    FirstMonthDate = FirstMonthDate.AddMonths(-1)
                    Return New Date(FirstMonthDate.Year, FirstMonthDate.Month, FirstDay)
                Else
                    Return Date.MinValue
                End If
            End With
        End If
    End Function

    ''' <summary>
    ''' Monday of the given date's week; a Sunday steps back six days, and the time of day is kept.
    ''' </summary>
    Public Shared Function GetWeekStartDate(ByVal aDate As Date) As Date
        Select Case aDate.DayOfWeek
            Case DayOfWeek.Monday
                Return aDate
            Case DayOfWeek.Tuesday
                Return aDate.AddDays(-1)
            Case DayOfWeek.Wednesday
                Return aDate.AddDays(-2)
            Case DayOfWeek.Thursday
                Return aDate.AddDays(-3)
            Case DayOfWeek.Friday
                Return aDate.AddDays(-4)
            Case DayOfWeek.Saturday
                Return aDate.AddDays(-5)
            Case DayOfWeek.Sunday
                Return aDate.AddDays(-6)
        End Select
    End Function

#End Region



#Region " Filter (Filterable Interface) "
    ''' <summary>
    ''' Same inclusive count as SelectedDaysCount, but for the given dates; it still returns 0 while
    ''' the stored selection is empty.
    ''' </summary>
    Private Function CalcSelectedDaysCount(ByVal StartDate As Date, ByVal EndDate As Date) As Integer
        If Me.IsSelectionEmpty Then Return 0
        If EndDate.Year = StartDate.Year Then
            Return EndDate.DayOfYear - StartDate.DayOfYear + 1
        Else
            Dim daysInYear As Integer = 365
            If Date.IsLeapYear(StartDate.Year) Then
                daysInYear = 366
            End If
            Return daysInYear + EndDate.DayOfYear - StartDate.DayOfYear + 1
        End If
    End Function
#Region "Control Date Selection"
    ''' <summary>
    ''' Nothing for a Date is Date.MinValue, so either bound left unset means no selection.
    ''' </summary>
    Private ReadOnly Property IsSelectionEmpty() As Boolean
        Get
            Return m_SelectionStartDate = Nothing OrElse m_SelectionEndDate = Nothing
        End Get
    End Property
    ''' <summary>
    ''' Scrolls the first panel to the selection start's month when the selection is not visible,
    ''' reloading through FirstElementDate; returns whether it scrolled.
    ''' </summary>
    Friend Function MakeSelectionVisible() As Boolean
        If Not Me.IsSelectionVisible Then
            Me.FirstElementDate = m_SelectionStartDate
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' The selection is visible when it covers the whole visible range, or when its start falls
    ''' after the first visible date and on or before the last. Without panels both dates are
    ''' MinValue and the result is False.
    ''' </summary>
    Private Function IsSelectionVisible() As Boolean
        Dim MonthEnd As Date = Me.LastDate

        If m_SelectionStartDate.CompareTo(Me.FirstDate) <= 0 Then
            If m_SelectionEndDate.CompareTo(MonthEnd) >= 0 Then
                'Selection ist past actual month
                Return True
            End If
        ElseIf m_SelectionStartDate.CompareTo(MonthEnd) <= 0 Then
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Stores the dates and cuts them to the maximum span, then applies the type: Single keeps only
    ''' the start day and Week trims to the week-day count. The week check uses the count from
    ''' before the maximum cut. With 7 days, a 10-day range ends at start + 6 and a 5-day range
    ''' stays.
    ''' </summary>
    Private Sub SetSelectionInner(ByVal StartDate As Date, ByVal EndDate As Date)

        m_SelectionStartDate = StartDate
        m_SelectionEndDate = EndDate
        Dim selectedDaysCount As Integer = Me.SelectedDaysCount
        If selectedDaysCount > Me.MaximalSelectedDaysCount Then
            m_SelectionEndDate = Me.m_SelectionStartDate.AddDays(Me.MaximalSelectedDaysCount - 1)
        End If

        Select Case m_SelectionChoice
            Case DaySelection.Single
                m_SelectionEndDate = m_SelectionStartDate
            Case DaySelection.Week
                If selectedDaysCount > m_WeekDayCount Then
                    m_SelectionEndDate = Me.m_SelectionStartDate.AddDays(Me.m_WeekDayCount - 1)
                End If
        End Select
    End Sub

    ''' <summary>
    ''' Public entry point: stores, repaints and, unless told not to, raises SelectionChanged at
    ''' once. The flag is cleared even if a handler throws.
    ''' </summary>
    Public Sub SetSelection(ByVal StartDate As Date, ByVal EndDate As Date, Optional ByVal RaiseEvents As Boolean = True)
        Me.SetSelectionInner(StartDate, EndDate)
        Me.Refresh()

        If RaiseEvents Then
            Try
                Me.m_SelectionChanged = True
                Me.ChangeSelection()
            Finally
                Me.m_SelectionChanged = False
            End Try
        End If
    End Sub
    ''' <summary>
    ''' Raises one event per flagged change, reporting the mouse-down date as the clicked date
    ''' together with the inclusive day count.
    ''' </summary>
    Private Sub ChangeSelection()
        If m_SelectionChanged Then
            m_SelectionChanged = False
            Dim selectedDaysCount As Integer = Me.SelectedDaysCount
            RaiseControlEvent(m_SelectionStartDate, m_SelectionEndDate, m_MouseDownDate, selectedDaysCount)
        End If
    End Sub

    ''' <summary>
    ''' Handles a click on a cell. The panel may change when the cell is an adjacent-month day, and
    ''' the clicked date then uses that panel's month with the same day number. A week-number click
    ''' always expands to a week, with Timespan forced to 7 days. A day click flags a change unless
    ''' a popup value is pending, and expands only in Week mode. Single and Timespan start as one
    ''' day, which OnMouseMove may widen.
    ''' </summary>
    Private Sub SelectSpan(ByVal element As Element, ByVal day As Element.Day, ByVal dayIndex As Integer, ByVal weekOfYearClicked As Boolean)
        element = Me.CheckDayInNextLastMonth(element, day, dayIndex)
        m_MouseDownDate = New Date(element.m_Year, element.m_Month, day.m_DayOfMonth)
        m_SelectionStartDate = m_MouseDownDate
        m_SelectionEndDate = m_MouseDownDate

        If weekOfYearClicked Then
            Me.m_SelectionChanged = True
            If m_SelectionChoice = DaySelection.Timespan Then
                m_WeekDayCount = 7
            End If
            SelectWeek(element, dayIndex)
        ElseIf Not m_PopUpClicked Then

            m_SelectionChanged = True
            If m_SelectionChoice = DaySelection.Week Then
                SelectWeek(element, dayIndex)
            End If
        End If
        ' When the view jumped months, the reload on mouse up does the repaint.
        If Not m_JumpToLastNextMonth Then
            Me.Refresh()
        End If

    End Sub

#Region " Week Selection "
    ''' <summary>
    ''' Walks from DayIndex in the direction of Iterator while the cell stays in the same grid row
    ''' and the week still has room, counting from the current selection size. Returns the index of
    ''' the last accepted cell, or the index one step back from DayIndex when none is accepted.
    ''' </summary>
    Private Function SelectWeekPart(ByVal DateElement As Element, ByVal DayIndex As Integer, ByVal WeekOfMonth As Integer, ByVal Iterator As Integer) As Integer
        Dim selectedDaysCount As Integer = Me.SelectedDaysCount
        While DayIndex >= 0 AndAlso DayIndex < DateElement.m_Days.Count
            Dim tmpDay As Element.Day = CType(DateElement.m_Days(DayIndex), Element.Day)
            If tmpDay.m_WeekOfMonth = WeekOfMonth AndAlso Me.m_WeekDayCount > selectedDaysCount Then
                selectedDaysCount += 1
            Else
                Return DayIndex - Iterator
            End If
            DayIndex += Iterator
        End While
        Return DayIndex - Iterator
    End Function
    ''' <summary>
    ''' Expands the clicked day to m_WeekDayCount days. It first walks back within the row to set
    ''' the start, then forward to set the end, continuing into the next panel (adding one if
    ''' needed) when the row reaches the month end. If the row still ends short, the rest spills
    ''' into the neighbouring month. With 7 days, a click on Wednesday in a full row walks back to
    ''' Monday, 3 days, and forward to Sunday.
    ''' </summary>
    Private Sub SelectWeek(ByVal FromDateElement As Element, ByVal FromDaysArrayIndex As Integer)
        Dim weekOfMonth As Integer = CType(FromDateElement.m_Days.Item(FromDaysArrayIndex), Element.Day).m_WeekOfMonth
        Dim startDayArrayIdx As Integer = Me.SelectWeekPart(FromDateElement, FromDaysArrayIndex - 1, weekOfMonth, -1)
        Me.m_SelectionStartDate = New Date(FromDateElement.m_Year, FromDateElement.m_Month, CType(FromDateElement.m_Days.Item(startDayArrayIdx), Element.Day).m_DayOfMonth)

        If Me.SelectedDaysCount < Me.m_WeekDayCount Then
            Dim endDayArrayIdx As Integer = FromDaysArrayIndex + 1
            Dim endOfActualMonthArrayIdx As Integer
            If Me.m_DatePickerElements.Count > 1 Then
                endOfActualMonthArrayIdx = Me.GetEndOfActualMonthArrayIndex(FromDateElement)
                ' With more than one panel, a forward walk that would start past this month's own
                ' days continues at index 0 of the next panel, using that panel's first row.
                If endDayArrayIdx < 0 OrElse endDayArrayIdx >= endOfActualMonthArrayIdx Then
                    If FromDateElement.IsLast Then
                        Me.AddLast()
                        FromDateElement = CType(Me.m_DatePickerElements(Me.m_DatePickerElements.Count - 1), Element)
                    Else
                        Dim idx As Integer = Me.m_DatePickerElements.IndexOf(FromDateElement)
                        FromDateElement = CType(Me.m_DatePickerElements(idx + 1), Element)
                    End If
                    endDayArrayIdx = 0
                    weekOfMonth = CType(FromDateElement.m_Days.Item(endDayArrayIdx), Element.Day).m_WeekOfMonth
                End If
            End If
            endDayArrayIdx = SelectWeekPart(FromDateElement, endDayArrayIdx, weekOfMonth, 1)

            Me.m_SelectionEndDate = New Date(FromDateElement.m_Year, FromDateElement.m_Month, CType(FromDateElement.m_Days.Item(endDayArrayIdx), Element.Day).m_DayOfMonth)

            If SelectedDaysCount() < Me.m_WeekDayCount Then
                endDayArrayIdx += 1
                endOfActualMonthArrayIdx = Me.GetEndOfActualMonthArrayIndex(FromDateElement)

                ' The row ended at the month end, so the remaining days come from the start of the
                ' next month; 2 days selected in the last row leave day 7 - 2 = 5 of the next
                ' month as the end.
                If endDayArrayIdx < 0 OrElse endDayArrayIdx >= endOfActualMonthArrayIdx Then
                    Dim EndMonthDate As Date = FromDateElement.GetHeaderAsDate.AddMonths(1)
                    m_SelectionEndDate = New Date(EndMonthDate.Year, EndMonthDate.Month, Me.m_WeekDayCount - Me.SelectedDaysCount)

                    If FromDateElement.IsLast AndAlso Me.m_DatePickerElements.Count > 1 Then
                        Me.AddLast()
                        m_JumpToLastNextMonth = True
                    End If
                Else

                    ' Otherwise the row was cut at the month start, so the remaining days come
                    ' from the end of the previous month. For a month starting on Thursday, a
                    ' Friday click gives Thursday to Sunday, 4 days. With a 31-day previous month,
                    ' the start becomes 31 - 3 + 1 = 29.
                    Dim NewMonthDate As Date = FromDateElement.GetHeaderAsDate.AddMonths(-1)

                    Dim DayInMonth As Integer = Date.DaysInMonth(NewMonthDate.Year, NewMonthDate.Month)
                    Dim dayStart As Integer = DayInMonth - (Me.m_WeekDayCount - Me.SelectedDaysCount) + 1

                    m_SelectionStartDate = New Date(NewMonthDate.Year, NewMonthDate.Month, dayStart)

                    If FromDateElement.IsFirst AndAlso Me.m_DatePickerElements.Count > 1 Then
                        Me.AddFirst()
                        m_JumpToLastNextMonth = True
                    End If

                End If

            End If

        End If

    End Sub
#End Region


#End Region

#End Region

#Region "Setting Coordinates"
    ''' <summary>
    ''' Places the cells of one panel. The day area starts right of the 18 px week column, and its
    ''' first row holds the weekday initials, so cells start one row lower. A first panel starts at
    ''' column 0, because its leading cells fill the columns before the 1st; other panels start at
    ''' the 1st's column. Cells wrap after seven columns, and each changed structure is written
    ''' back.
    ''' </summary>
    Private Sub SetDaysRectangles(ByVal Element As Element)
        With Element
            Const NO_WEEKDAYS As Integer = 7

            ' Days and Weeks
            .m_DaysRectangle = New Rectangle(.m_HeaderRectangle.X + m_DEFAULT_DAYSIZE _
                                            , .m_HeaderRectangle.Bottom _
                                            , .m_Rectangle.Width - m_DEFAULT_DAYSIZE _
                                            , .m_Rectangle.Height - .m_HeaderRectangle.Height)

            Dim tmpRectX As Integer
            Dim tmpRectY As Integer
            Dim tmpWeekDay As Integer
            If .IsFirst Then
                tmpRectX = .m_DaysRectangle.X 'Width = 7 * DEFAULT_HEIGHT, the following line because ISFIRST handling
                tmpWeekDay = 0
            Else
                tmpRectX = .m_DaysRectangle.X + .m_FirstDayOfWeek * m_DEFAULT_DAYSIZE
                tmpWeekDay = .m_FirstDayOfWeek
            End If

            tmpRectY = .m_DaysRectangle.Y + m_DEFAULT_DAYSIZE

            For i As Integer = 0 To .m_Days.Count - 1

                Dim tmp As Element.Day = CType(.m_Days(i), Element.Day)
                tmp.m_Rectangle = New Rectangle(tmpRectX, tmpRectY, m_DEFAULT_DAYSIZE, m_DEFAULT_DAYSIZE)
                .m_Days(i) = tmp

                tmpWeekDay += 1
                If tmpWeekDay < NO_WEEKDAYS Then
                    tmpRectX = tmpRectX + m_DEFAULT_DAYSIZE
                Else 'newline
                    tmpRectY = tmpRectY + m_DEFAULT_DAYSIZE
                    tmpRectX = .m_DaysRectangle.X
                    tmpWeekDay = 0
                End If

            Next

        End With
    End Sub

    ''' <summary>
    ''' The week column is 18 px plus the line pen width wide. Its cells start below the weekday
    ''' row, aligned with the day rows.
    ''' </summary>
    Private Sub SetWeekOfYearRectangles(ByVal Element As Element)
        With Element
            Dim tmpRectX As Integer = Element.m_HeaderRectangle.X

            Dim tmpRectY As Integer = Element.m_HeaderRectangle.Bottom

            Element.m_WeeksOfYearRectangle = New Rectangle(tmpRectX _
                                                , tmpRectY _
                                                , m_DEFAULT_DAYSIZE + CInt(m_PenLine.Width) _
                                                , Element.m_Rectangle.Height - Element.m_HeaderRectangle.Height)

            tmpRectY = Element.m_WeeksOfYearRectangle.Y + _
                    m_DEFAULT_DAYSIZE


            For i As Integer = 0 To Element.m_WeeksOfYear.Count - 1
                Dim tmp As Element.Day = CType(Element.m_WeeksOfYear(i), Element.Day)

                tmp.m_Rectangle = New Rectangle(Element.m_WeeksOfYearRectangle.X, tmpRectY, m_DEFAULT_DAYSIZE, m_DEFAULT_DAYSIZE)

                Element.m_WeeksOfYear(i) = tmp
                tmpRectY = tmpRectY + m_DEFAULT_DAYSIZE
            Next
        End With
    End Sub

    ''' <summary>
    ''' Flows panels left to right and starts a new row when the next column would pass the control
    ''' width. The very first column is always placed, so at least one panel is visible. For a width
    ''' of 460, 149 × 3 = 447 fits and 596 does not, so panels wrap after three.
    ''' m_TotalElementsInWidth is the column count of row 0, and m_TotalElementsInHeight is the row
    ''' count.
    ''' </summary>
    Private Sub SetRectangles()

        m_TotalElementsInHeight = 0
        m_TotalElementsInWidth = 0


        Dim X As Integer
        Dim Y As Integer


        For Each Element As Element In m_DatePickerElements

            If m_DEFAULT_DEWIDTH * (X + 1) > Me.Size.Width AndAlso X = 0 Then 'console element greate than the visible

                Element.m_Rectangle = New Rectangle(X * m_DEFAULT_DEWIDTH, _
                                                  Y * m_DEFAULT_DEHEIGHT, _
                                                  m_DEFAULT_DEWIDTH, _
                                                  m_DEFAULT_DEHEIGHT) 'make it visible anyway
                X += 1

            ElseIf m_DEFAULT_DEWIDTH * (X + 1) <= Me.Size.Width Then


                Element.m_Rectangle = New Rectangle(X * m_DEFAULT_DEWIDTH, _
                                                  Y * m_DEFAULT_DEHEIGHT, _
                                                  m_DEFAULT_DEWIDTH, _
                                                  m_DEFAULT_DEHEIGHT)
                X += 1
                If Y = 0 Then
                    Me.m_TotalElementsInWidth = X
                End If

            Else 'new line
                X = 0
                Y += 1
                Element.m_Rectangle = New Rectangle(X * m_DEFAULT_DEWIDTH, _
                                                  Y * m_DEFAULT_DEHEIGHT, _
                                                  m_DEFAULT_DEWIDTH, _
                                                  m_DEFAULT_DEHEIGHT)

                X += 1
                Me.m_TotalElementsInHeight = Y

            End If
            Element.m_HeaderRectangle = New Rectangle(Element.m_Rectangle.X, _
                                                      Element.m_Rectangle.Y, _
                                                      Element.m_Rectangle.Width, _
                                                      m_DEFAULT_HEADERHEIGHT)

            SetDaysRectangles(Element)
            SetWeekOfYearRectangles(Element)
        Next

        ' Y holds the index of the last row, so adding one gives the row count.
        m_TotalElementsInHeight += 1
    End Sub

#End Region

#Region "Add and Remove DatePickerElements"

    ''' <summary>
    ''' Index just past the panel's own cells: the days of the month, plus the leading cells when
    ''' the panel is first, e.g. 31 + 3 = 34.
    ''' </summary>
    Private Function GetEndOfActualMonthArrayIndex(ByVal Element As Element) As Integer

        Dim returnValue As Integer = Element.m_DaysInMonth
        With Element
            If .IsFirst Then
                Dim tmpLastMonthCounter As Integer = 0
                For i As Integer = 0 To .m_Days.Count - 1
                    Dim tmpDay As Element.Day = CType(.m_Days(i), Element.Day)
                    If tmpDay.m_IsLastMonth Then
                        tmpLastMonthCounter += 1
                    End If
                Next
                returnValue += tmpLastMonthCounter
            End If
        End With
        Return returnValue
    End Function


    ''' <summary>
    ''' Panel flagged first, or Nothing when none is.
    ''' </summary>
    Private Function GetFirst() As Element
        For Each Element As Element In m_DatePickerElements
            If Element.IsFirst Then
                Return Element
            End If
        Next
    End Function
    Private Function GetLast() As Element
        For i As Integer = m_DatePickerElements.Count - 1 To 0 Step -1
            Dim Element As Element = CType(m_DatePickerElements(i), Element)
            If Element.IsLast Then
                Return Element
            End If
        Next
    End Function
    ''' <summary>
    ''' Panel showing the date's month, or Nothing.
    ''' </summary>
    Friend Default ReadOnly Property [Item](ByVal [Date] As Date) As Element
        Get
            For Each Element As Element In m_DatePickerElements
                If [Date].Year = Element.m_Year AndAlso [Date].Month = Element.m_Month Then
                    Return Element
                End If
            Next

        End Get
    End Property

    ''' <summary>
    ''' Hands the last flag to the previous panel so that panel gains trailing cells.
    ''' </summary>
    Private Sub RemoveLast()
        If Me.m_DatePickerElements.Count = 0 Then Return
        Dim idx As Integer = Me.m_DatePickerElements.Count - 1
        With CType(Me.m_DatePickerElements(idx), Element)
            If idx > 0 AndAlso .IsLast Then
                CType(Me.m_DatePickerElements(idx - 1), Element).IsLast = True
            End If
            .Dispose()
        End With
        Me.m_DatePickerElements.Remove(Me.m_DatePickerElements(idx))
    End Sub
    ''' <summary>
    ''' Passes the first and last flags to the neighbours. Dropping the first panel moves the view
    ''' one month on, so the offset rises by one.
    ''' </summary>
    Private Sub RemoveAt(ByVal AtPosition As Integer)
        If AtPosition >= m_DatePickerElements.Count OrElse AtPosition < 0 Then Return
        With DirectCast(m_DatePickerElements(AtPosition), Element)
            If .IsLast AndAlso AtPosition - 1 >= 0 Then
                DirectCast(m_DatePickerElements(AtPosition - 1), Element).IsLast = True
            End If
            If .IsFirst AndAlso AtPosition + 1 < m_DatePickerElements.Count Then
                DirectCast(m_DatePickerElements(AtPosition + 1), Element).IsFirst = True
                m_OffsetFromActualDay += 1
            End If
            .Dispose()
        End With
        m_DatePickerElements.RemoveAt(AtPosition)
    End Sub

    Private Sub RemoveAll()
        If m_DatePickerElements.Count = 0 Then Return
        Do While m_DatePickerElements.Count > 0
            RemoveLast()
        Loop
    End Sub

    ''' <summary>
    ''' The first panel goes at the current month plus the offset and is both first and last. Later
    ''' panels follow the last panel's month and take over the last flag.
    ''' </summary>
    Private Sub Add()
        Dim addElement As Element = Nothing
        If m_DatePickerElements.Count <= 0 Then
            Dim newStartDate As Date = m_ActualDate.AddMonths(Me.m_OffsetFromActualDay)
            addElement = New Element(newStartDate.Year, newStartDate.Month)
            addElement.IsFirst = True
            addElement.IsLast = True
        Else
            Dim lastElement As Element = CType(m_DatePickerElements(m_DatePickerElements.Count - 1), Element)
            lastElement.IsLast = False
            Dim newElementDate As Date = lastElement.GetHeaderAsDate().AddMonths(1)
            addElement = New Element(newElementDate.Year, newElementDate.Month)
            addElement.IsLast = True


        End If
        m_DatePickerElements.Add(addElement)


    End Sub

    ''' <summary>
    ''' Rebuilds the view as one panel on the given month, with both arrows inside its header.
    ''' </summary>
    Private Sub AddPopUp(ByVal PopUpValue As Date)
        Me.RemoveAll()
        Dim tmp As New Element(PopUpValue.Year, PopUpValue.Month)
        tmp.IsFirst = True
        tmp.IsLast = True
        m_DatePickerElements.Add(tmp)

        Dim backImage As Size = Me.Skin.ControlSkin.GetImage(m_BackwardIconKey).Size
        Dim forwardImage As Size = Me.Skin.ControlSkin.GetImage(m_ForwardIconKey).Size

        m_BackwardIconRectangle = New Rectangle(0, 0, backImage.Width, backImage.Height)
        m_ForwardIconRectangle = New Rectangle(m_DEFAULT_DEWIDTH - forwardImage.Width, _
                                                0, forwardImage.Width, forwardImage.Height)

        SetRectangles()

    End Sub

    ''' <summary>
    ''' Scrolls back one month. Popup mode rebuilds on the previous month; otherwise a new first
    ''' panel is inserted, and the OnResize call then removes the surplus panel at the end.
    ''' </summary>
    Private Sub AddFirst()
        If Me.m_IsPopUp Then

            m_PopUpValue = m_PopUpValue.AddMonths(-1)
            Me.AddPopUp(m_PopUpValue)
        Else

            Dim ExistingStartElm As Element = CType(m_DatePickerElements(0), Element)
            ExistingStartElm.IsFirst = False
            Dim newElementDate As Date = ExistingStartElm.GetHeaderAsDate().AddMonths(-1)
            Dim newElement As New Element(newElementDate.Year, newElementDate.Month)
            newElement.IsFirst = True
            m_DatePickerElements.Insert(0, newElement)
        End If
        m_OffsetFromActualDay -= 1
        Me.OnResize(Me.Position, Me.Size)
    End Sub
    ''' <summary>
    ''' Scrolls forward one month. Popup mode rebuilds on the next month and leaves the offset
    ''' unchanged. Otherwise a new last panel is appended and the first one removed, and RemoveAt
    ''' raises the offset by one. OnResize then lays the panels out again.
    ''' </summary>
    Private Sub AddLast()
        If Me.m_IsPopUp Then
            m_PopUpValue = m_PopUpValue.AddMonths(1)
            Me.AddPopUp(m_PopUpValue)
        Else

            Dim existWidth As Integer = m_DatePickerElements.Count - 1
            Dim ExistingEndElm As Element = CType(m_DatePickerElements(existWidth), Element)
            ExistingEndElm.IsLast = False
            Dim newElementDate As Date = ExistingEndElm.GetHeaderAsDate().AddMonths(1)
            Dim newElement As New Element(newElementDate.Year, newElementDate.Month)
            newElement.IsLast = True
            m_DatePickerElements.Add(newElement)
            Me.RemoveAt(0)

        End If
        Me.OnResize(Me.Position, Me.Size)
    End Sub

    ''' <summary>
    ''' Scrolls by the number of month boundaries between the dates, one AddLast or AddFirst per
    ''' month; panels starting in March and a target anywhere in May mean two steps forward. Returns
    ''' False when nothing moved: equal dates, the same month, or an unset date.
    ''' </summary>
    Private Function AddElement(ByVal ExistingDate As Date, ByVal NewDate As Date) As Boolean
        If ExistingDate = NewDate OrElse ExistingDate = Date.MinValue OrElse NewDate = Date.MinValue Then
            Return False
        End If
        Dim MonthDifferenc As Long = DateAndTime.DateDiff(DateInterval.Month, ExistingDate, NewDate, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1)

        If MonthDifferenc > 0 Then
            Do While MonthDifferenc > 0
                Me.AddLast()
                MonthDifferenc -= 1
            Loop
        ElseIf MonthDifferenc < 0 Then
            Do While MonthDifferenc < 0
                Me.AddFirst()
                MonthDifferenc += 1
            Loop
        Else
            Return False
        End If

        Return True
    End Function


#End Region

    ''' <summary>
    ''' Marks the first cell in the chosen part of the panel whose day number equals CheckDay. It
    ''' records the item ID once and replaces the background brush when the rule has a color,
    ''' disposing the old brush. It sets bold or regular unless the rule leaves the font undefined.
    ''' </summary>
    Private Sub ApplyOnDay(ByVal Rule As Rules.Rule, ByVal ItemID As Long, ByRef DateElement As Element, ByVal ApplyOn As Rules.ApplyOn, ByVal CheckDay As Integer)

        For i As Integer = 0 To DateElement.m_Days.Count - 1

            Dim [Set] As Boolean = False
            Dim Day As Element.Day = CType(DateElement.m_Days(i), Element.Day)

            Select Case ApplyOn
                Case Rules.ApplyOn.ActualMonth : [Set] = (Not Day.m_IsLastMonth AndAlso Not Day.m_IsNextMonth)
                Case Rules.ApplyOn.PreviousMonth : [Set] = Day.m_IsLastMonth
                Case Rules.ApplyOn.NextMonth : [Set] = Day.m_IsNextMonth
            End Select

            If [Set] AndAlso Day.m_DayOfMonth = CheckDay Then
                If Not Day.m_Items.ContainsKey(ItemID) Then
                    Day.m_Items.Add(ItemID, ItemID)
                End If
                If Not Rule.m_BGColor.IsEmpty Then
                    If Not Day.Style.m_BGBrush Is Nothing Then
                        Day.Style.m_BGBrush.Dispose()
                    End If
                    Day.Style.m_BGBrush = New SolidBrush(Rule.m_BGColor)
                End If
                If Rule.m_FontBold = TriState.Active Then
                    Day.Style.m_FontStyle = FontStyle.Bold
                ElseIf Rule.m_FontBold = TriState.InActive Then
                    Day.Style.m_FontStyle = FontStyle.Regular
                End If
                DateElement.m_Days(i) = Day
                Exit For
            End If
        Next
    End Sub
    ''' <summary>
    ''' Walks every day from start to end. For own days it looks up the panel of each month as the
    ''' walk crosses months, and it skips months without a panel. For leading or trailing cells the
    ''' panel is fixed, and the walk stops at the first day outside that adjacent month, so only a
    ''' range that starts inside that month marks them.
    ''' </summary>
    Private Sub SetItemInner(ByVal ItemID As Long, ByVal ApplyOn As Rules.ApplyOn, ByVal Element As Element, ByVal Rule As Rules.Rule, ByVal StartDate As Date, ByVal EndDate As Date)

        Dim DayIterator As Date = StartDate
        Dim CompareDate As Date = Date.MinValue

        If Not Element Is Nothing Then
            CompareDate = Element.GetHeaderAsDate()

            If ApplyOn = Rules.ApplyOn.NextMonth Then
                CompareDate = Element.GetHeaderAsDate.AddMonths(1)
            ElseIf ApplyOn = Rules.ApplyOn.PreviousMonth Then
                CompareDate = Element.GetHeaderAsDate.AddMonths(-1)
            End If

        End If
        Do While DayIterator.Date <= EndDate.Date

            Select Case ApplyOn
                Case Rules.ApplyOn.ActualMonth
                    If Element Is Nothing OrElse Element.m_Year <> DayIterator.Year OrElse Element.m_Month <> DayIterator.Month Then
                        Element = Me.Item(DayIterator)
                    End If
            End Select

            If Not Element Is Nothing Then
                If Not ApplyOn = Rules.ApplyOn.ActualMonth Then
                    If CompareDate.Year <> DayIterator.Year OrElse CompareDate.Month <> DayIterator.Month Then
                        Exit Sub
                    End If
                End If
                Me.ApplyOnDay(Rule, ItemID, Element, ApplyOn, DayIterator.Day)
            End If

            DayIterator = DayIterator.AddDays(1)
        Loop
    End Sub
    ''' <summary>
    ''' Marks one day on the panel of its month. It also passes the same day number to the leading
    ''' cells of the first panel and the trailing cells of the last, where ApplyOnDay matches by day
    ''' number alone.
    ''' </summary>
    Private Sub SetItem(ByVal Rule As Rules.Rule, ByVal ItemID As Long, ByVal StartDate As Date)
        'item a element where the date is from the month (Dayorder at Parent not visible, so check the dayorder on the Actual Month)
        Dim Element As Element = Me.Item(StartDate)
        If Not Element Is Nothing Then
            Me.ApplyOnDay(Rule, ItemID, Element, Rules.ApplyOn.ActualMonth, StartDate.Day)
        End If

        'item b element which is a last month (Dayorder at parent not visible, so set item to the last index of the month at the parent)
        'item c element which is a next month (Dayorder not visible, so check the dayorder on the Actual Month)
        Element = Me.GetFirst()
        If Not Element Is Nothing Then
            Me.ApplyOnDay(Rule, ItemID, Element, Rules.ApplyOn.PreviousMonth, StartDate.Day)
        End If

        Element = Me.GetLast()
        If Not Element Is Nothing Then
            Me.ApplyOnDay(Rule, ItemID, Element, Rules.ApplyOn.NextMonth, StartDate.Day)
        End If

    End Sub
    ''' <summary>
    ''' Marks a range on the own days, then on the first panel's leading cells and the last panel's
    ''' trailing cells.
    ''' </summary>
    Private Sub SetItem(ByVal Rule As Rules.Rule, ByVal ItemID As Long, ByVal StartDate As Date, ByVal EndDate As Date)

        'item a element where the date is from the month (Dayorder at Parent not visible, so check the dayorder on the Actual Month)
        Me.SetItemInner(ItemID, Rules.ApplyOn.ActualMonth, Nothing, Rule, StartDate, EndDate)

        'item b element which is a last month (Dayorder at parent not visible, so set item to the last index of the month at the parent)

        Me.SetItemInner(ItemID, Rules.ApplyOn.PreviousMonth, Me.GetFirst(), Rule, StartDate, EndDate)

        'item c element which is a next month (Dayorder not visible, so check the dayorder on the Actual Month)
        Me.SetItemInner(ItemID, Rules.ApplyOn.NextMonth, Me.GetLast(), Rule, StartDate, EndDate)
    End Sub

    ''' <summary>
    ''' Rebuilds all marks: clears every cell, then runs each rule's query for the visible range,
    ''' last rule first, and marks each row. It stops at the first rule, counting from the end, that
    ''' has no start column, and skips rules whose result lacks the start column.
    ''' </summary>
    Private Sub SetItems()
        If String.IsNullOrEmpty(Me.m_RelatedCalendarName) OrElse Me.IsPopUp OrElse (Me.m_Rules.Count <= 0) Then
            Return
        End If

        Me.ResetItems()
        For i As Integer = m_Rules.Count - 1 To 0 Step -1
            Dim rule As Rules.Rule = m_Rules(i)
            Dim StartDateCol As String = rule.m_StartDateColumn
            Dim EndDateCol As String = rule.m_EndDateColumn
            If rule.m_StartDateColumn.Trim() = "" Then
                Return
            End If

            Dim ContentTable As Table = Me.GetRuleTable(rule)
            If ContentTable Is Nothing OrElse ContentTable.Columns(StartDateCol) = False Then
                Continue For
            End If


            For j As Integer = 0 To ContentTable.RowCount - 1


                ' All rows of a rule without a usable ID column share ID -2.
                Dim ItemID As Long = -2
                If rule.m_IDColumn <> "" AndAlso ContentTable.Columns.Exists(rule.m_IDColumn) Then
                    ItemID = CLng(ContentTable.GetValue(j, rule.m_IDColumn))
                End If
                Dim iterStartDate As Date = Date.MinValue
                Dim startValue As Object = ContentTable.GetValue(j, StartDateCol)

                If IsDate(startValue) Then
                    iterStartDate = CDate(startValue)
                End If

                ' Rows whose start is not a date are skipped. An end that is not a date marks only
                ' the start day, and a missing end column skips the row.
                If Date.Compare(iterStartDate, Date.MinValue) <> 0 Then
                    If EndDateCol.Trim() = "" Then
                        Me.SetItem(rule, ItemID, iterStartDate)
                    ElseIf ContentTable.Columns(EndDateCol) Then
                        Dim iterEndDate As Date = Date.MinValue
                        Dim endValue As Object = ContentTable.GetValue(j, EndDateCol)
                        If IsDate(endValue) Then
                            iterEndDate = CDate(endValue)
                        End If

                        If Date.Compare(iterEndDate, Date.MinValue) = 0 Then
                            Me.SetItem(rule, ItemID, iterStartDate)
                        Else
                            Me.SetItem(rule, ItemID, iterStartDate, iterEndDate)
                        End If
                    End If
                End If


            Next
        Next
    End Sub

#End Region

#Region " BWA Calendar Binding "
    ''' <summary>
    ''' ID -1 clears all items of the cell; any other ID is removed only if present. The style is
    ''' reset only when no items remain, so a cell keeps its brush while other items still mark it.
    ''' </summary>
    Private Sub ResetItem(ByVal Element As Element, ByVal DayIndex As Integer, Optional ByVal ItemID As Long = -1)
        Dim Day As Element.Day = CType(Element.m_Days(DayIndex), Element.Day)
        If Day.m_Items.ContainsKey(ItemID) OrElse ItemID = -1 Then
            If ItemID = -1 Then
                Day.m_Items.Clear()
            Else
                Day.m_Items.Remove(ItemID)
            End If
            If Day.m_Items.Count <= 0 Then
                If Not Day.Style.m_BGBrush Is Nothing Then
                    Day.Style.m_BGBrush.Dispose()
                    Day.Style.m_BGBrush = Nothing
                End If
                Day.Style.m_FontStyle = FontStyle.Regular
            End If
            Element.m_Days(DayIndex) = Day
        End If
    End Sub

    Private Sub ResetItems()
        For Each Element As Element In Me.m_DatePickerElements
            For d As Integer = 0 To Element.m_Days.Count - 1
                Me.ResetItem(Element, d)
            Next
        Next
    End Sub
#End Region

#Region " SQL "


#Region " Filter (Filterable Interface) "
    ''' <summary>
    ''' Returns the related control's selected toolbar filters in parentheses. Returns an empty
    ''' string when there is no related name, the control is not found, or it is not filterable.
    ''' </summary>
    Public Function GetFilterSQL() As String
        Dim SQL As String = ""

        If Not Me.m_RelatedCalendarName = "" Then
            If Me.Container?.Host.ControlNames?.ContainsKey(Me.m_RelatedCalendarName) Then
                Dim crit As OblaTec.BW2Browser.Forms.Control = Me.Container.Host.Control(Me.m_RelatedCalendarName)

                If TypeOf (crit) Is IFilterable Then

                    Dim FiSQL As String = CType(crit, IFilterable).FilterToolbar.SelectedFiltersSQL()
                    If FiSQL <> "" Then
                        If SQL = "" Then
                            SQL = "( " & FiSQL & " )"
                        Else
                            SQL = SQL & " AND ( " & FiSQL & " )"
                        End If
                    End If
                End If
            End If
        End If

        Return SQL
    End Function
#End Region


    ''' <summary>
    ''' Expands the statement through the data provider and returns empty if the result is blank.
    ''' ExtendString and the related filter are joined with AND into one condition. It is appended
    ''' to the unexpanded statement after AND if a WHERE part already exists, or after WHERE, and
    ''' the result is expanded again. "SELECT a FROM t" with "0=1" and no filter gives "SELECT a
    ''' FROM t WHERE ( 0=1 )".
    ''' </summary>
    Private Function GetStatement(ByVal SQLStatement As String, ByVal ExtendString As String) As String
        If SQLStatement = "" Then
            Return ""
        End If

        Dim SQL As String = Me.Container.ControlDataProvider.ReplaceSQL(SQLStatement, True)

        SQL = OblaTec.BW2Browser.Forms.Control.TrimString(SQL)

        If SQL = "" Then
            Return ""
        End If

        'Extend SQL with WHERE Statement
        Dim Where As String = ""
        If ExtendString <> "" Then
            If Where = "" Then
                Where = "( " & ExtendString & " )"
            Else
                Where &= " AND ( " & ExtendString & " )"
            End If
        End If
        Dim str As String = GetFilterSQL()
        If str <> "" Then
            If Where = "" Then
                Where = "( " & str & " )"
            Else
                Where &= " AND ( " & str & " )"
            End If
        End If
        If Where <> "" Then
            If TableUtilities.HasWherePart(SQL) Then
                SQLStatement &= " AND " & Where
            Else
                SQLStatement &= " WHERE " & Where
            End If
        End If
        Return Me.Container.ControlDataProvider.ReplaceSQL(SQLStatement, True)
    End Function

    ''' <summary>
    ''' Loads a rule's rows for the visible range, from the first visible date to the day after the
    ''' last, written as ODBC timestamp literals. A rule without an end column compares its start
    ''' column on both sides. Handlers may rewrite the SQL and replace the table. A blank statement
    ''' is not run, but the second event still fires with Nothing. Any error, or having no visible
    ''' range, returns Nothing.
    ''' </summary>
    Private Function GetRuleTable(ByVal Rule As Rules.Rule, Optional ByVal AdditionalRestriction As String = "") As Table
        Dim StartDateColumn As String = Rule.m_StartDateColumn
        Dim EndDateColumn As String = Rule.m_EndDateColumn

        Try
            If EndDateColumn.Trim() = "" Then
                EndDateColumn = StartDateColumn
            End If
            Dim tmpFirstDate As Date = Me.GetFirstVisibleDate()
            Dim tmpLastDate As Date = Me.GetLastVisibleDate()
            If tmpFirstDate = DateTime.MinValue OrElse tmpLastDate = DateTime.MinValue Then
                Return Nothing
            End If
            Dim firstDate As String = "{ ts '" & Format(tmpFirstDate, "yyyy-MM-dd HH:mm:ss") & "' }"
            Dim lastDate As String = "{ ts '" & Format(tmpLastDate.AddDays(1), "yyyy-MM-dd HH:mm:ss") & "' }"
            ' Loads rows whose range overlaps the visible span: start before the day after the
            ' last visible day and end on or after the first.
            Dim where As String = "(" & StartDateColumn & " < " & lastDate & ") AND (" & EndDateColumn & " >= " & firstDate & ")"
            If AdditionalRestriction <> "" Then
                where &= " AND (" & AdditionalRestriction & ")"
            End If

            Dim sql As String = Me.GetStatement(Rule.m_SQL, where)
            Me.RaiseBeforeRefreshingData(sql)

            Dim ret As Table = Nothing
            If sql.Trim() <> "" Then
                ret = Me.GetTable(sql)
            End If

            Me.RaiseRefreshingData(ret, StartDateColumn, EndDateColumn, Rule.m_IDColumn)
            Return ret
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

#End Region

#Region "Project specific ConditionEditor"
    ''' <summary>
    ''' Checks a rule statement and derives its columns from a schema-only query with the filter
    ''' 0=1. The first column must be a date and becomes the start; a date second column becomes the
    ''' end and a string or integer third column the ID. Statements containing "*" are rejected.
    ''' Messages go to the SQL editor when an editor item is given, otherwise to the control.
    ''' Developers see the database error text, others a generic text. Returns True when the rule is
    ''' usable.
    ''' </summary>
    Private Function InitializeRule(ByVal Rule As Rules.Rule, Optional ByVal EditItem As BusinessItem = Nothing) As Boolean
        If Rule.m_SQL.Trim() = "" Then
            If Not EditItem Is Nothing Then
                EditItem.Host.Control("InputRuleBold").Enabled = False
                EditItem.Host.Control("InputRuleBGColor").Enabled = False
            End If

            Return False
        End If
        If Rule.m_SQL.IndexOf("*") <> -1 Then


            Dim msg As String = Me.GetCaptionByKey("BW2SpecifyDateColumn")
            If EditItem Is Nothing Then
                Me.BalloonBox(msg, m_txtTitleBW2StatementError, "msgbox2")
            Else
                EditItem.Host.Control("RTFSQLStatement").BalloonBox(msg, m_txtTitleBW2StatementError, "msgbox2")
            End If

            Return False

        End If
        Dim TestTable As Table
        Try
            TestTable = Me.GetTable(Me.GetStatement(Rule.m_SQL, "0=1"))
        Catch ex As Exception
            Me.TraceError(ex)
            Dim msg As String = ex.Message
            If Not Me.IsUserSolutionDeveloper Then
                msg = Me.GetCaptionByKey("nosql")
            End If
            If EditItem Is Nothing Then
                Me.BalloonBox(msg, m_txtTitleBW2StatementError, "msgbox2")
            Else
                EditItem.Host.Control("InputRuleBold").Enabled = False
                EditItem.Host.Control("InputRuleBGColor").Enabled = False
                EditItem.Host.Control("RTFSQLStatement").BalloonBox(msg, m_txtTitleBW2StatementError, "msgbox2")
            End If

            Return False
        End Try

        If TestTable Is Nothing Then
            Return False
        End If

        If TestTable.Columns.Count <= 0 Then
            Dim msg As String = Me.GetCaptionByKey("BW2SpecifyAtLeastOneColumn")
            If EditItem Is Nothing Then
                Me.BalloonBox(msg, m_txtTitleBW2StatementError, "msgbox2")
            Else
                EditItem.Host.Control("InputRuleBold").Enabled = False
                EditItem.Host.Control("InputRuleBGColor").Enabled = False
                EditItem.Host.Control("RTFSQLStatement").BalloonBox(msg, m_txtTitleBW2StatementError, "msgbox2")
            End If

            Return False
        End If

        If TestTable.Columns.Column(0).DataType = DataTypeEnum.tDate Then
            Rule.m_StartDateColumn = TestTable.Columns.Column(0).Name
            ' A second column that is not a date leaves the end column as it was.
            If TestTable.Columns.Count > 1 Then
                If TestTable.Columns.Column(1).DataType = DataTypeEnum.tDate Then
                    Rule.m_EndDateColumn = TestTable.Columns.Column(1).Name
                End If
            End If
            If TestTable.Columns.Count > 2 Then
                If TestTable.Columns.Column(2).DataType = DataTypeEnum.tString OrElse TestTable.Columns.Column(2).DataType = DataTypeEnum.tInteger Then
                    Rule.m_IDColumn = TestTable.Columns.Column(2).Name
                End If
            End If
        Else
            Dim msg As String = Me.GetCaptionByKey("BW2FirstHasToBeDateColumn")
            If EditItem Is Nothing Then
                Me.BalloonBox(msg, m_txtTitleBW2StatementError, "msgbox2")
            Else
                EditItem.Host.Control("RTFSQLStatement").BalloonBox(msg, m_txtTitleBW2StatementError, "msgbox2")
            End If

            Return False
        End If
        If EditItem IsNot Nothing Then
            EditItem.Host.Control("InputRuleBold").Enabled = True
            EditItem.Host.Control("InputRuleBGColor").Enabled = True
        End If
        Return True
    End Function

    ''' <summary>
    ''' Offers only an empty entry for the related calendar choice.
    ''' </summary>
    Private Function GetCalendarControls() As OblaTec.BW2Browser.Tools.ListItems
        Dim li As ListItems = New ListItems(False)
        li.Add("", "")
        Return li
    End Function

#End Region

    ''' <summary>
    ''' The byte values are written to the layout stream, so renumbering them would misread stored
    ''' layouts.
    ''' </summary>
    Friend Enum TriState As Byte
        InActive = 0
        Active = 1
        UnDefined = 2
    End Enum

End Class
End Namespace
