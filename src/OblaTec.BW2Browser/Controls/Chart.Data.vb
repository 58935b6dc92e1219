Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging
Imports System.Drawing.Text
Imports System.Windows.Forms.VisualStyles.VisualStyleElement.Window
Imports OblaTec.BW2Browser.Tools.TableUtilities
Imports OblaTec.BW2Browser.Tools
Imports OblaTec.BW2Browser.Forms
Imports OblaTec.BW2Browser.Controls
Imports System.Data.SqlClient
Imports System.ComponentModel
Imports OblaTec.BW2Global

Namespace Controls

    Partial Public Class Chart
        Inherits Forms.Control
        Implements IFilterableControl

        ' Each part of the chart has its own feature
        ' which is treated in the corresponding class
        ' Here are the parts of the chart:
        ' - the Series: taken care of by ChartSeries
        ' - the Legend: taken care of by Legend
        ' - the Axes: taken care of by Axes

        '---
        ' Used to define the default seperator
        '---
        ' The style of chart: tne type of X axis
        ' is it a timescale or is it not
        '---
        ' These objects handle the substructures of the chart

        ''' <summary>
        ''' The names in the report are deduplicated across all origin tables. One missing name uses
        ''' the singular message and several use the plural one.
        ''' </summary>
        Private Sub CheckColumnsExists(Serie As ChartSeries.Serie)
            ' Make sure the columns exist in the dataset
            Dim CaptionsHT As Hashtable
            CaptionsHT = New Hashtable()
            For TableIdx = 0 To Serie.m_OriginTables.GetUpperBound(0)
                Dim OriginTable As Table = Serie.m_OriginTables(TableIdx)
                For ColumnIdx = 0 To Serie.ColumnsCategoryAxis.Count - 1
                    Dim ColumnCA As ChartSeries.Serie.Columns.Column = Serie.ColumnsCategoryAxis(ColumnIdx)
                    If Not OriginTable.Columns.Exists(ColumnCA.m_Name) Then
                        If Not CaptionsHT.ContainsKey(ColumnCA.m_Name) Then
                            CaptionsHT.Add(ColumnCA.m_Name, GetCaptionByKey(ColumnCA.m_Name))
                        End If
                    End If
                Next
                For ColumnIdx = 0 To Serie.ColumnsValueAxis.Count - 1
                    Dim ColumnVA As ChartSeries.Serie.Columns.Column = Serie.ColumnsValueAxis(ColumnIdx)
                    If Not OriginTable.Columns.Exists(ColumnVA.m_Name) Then
                        If Not CaptionsHT.ContainsKey(ColumnVA.m_Name) Then
                            CaptionsHT.Add(ColumnVA.m_Name, GetCaptionByKey(ColumnVA.m_Name))
                        End If
                    End If
                Next
                For ColumnIdx = 0 To Serie.ColumnsData.Count - 1
                    Dim ColumnD As ChartSeries.Serie.Columns.Column
                    ColumnD = Serie.ColumnsData(ColumnIdx)
                    If Not OriginTable.Columns.Exists(ColumnD.m_Name) Then
                        If Not CaptionsHT.ContainsKey(ColumnD.m_Name) Then
                            CaptionsHT.Add(ColumnD.m_Name, GetCaptionByKey(ColumnD.m_Name))
                        End If
                    End If
                Next
            Next
            If CaptionsHT.Count > 0 Then
                Dim Names(CaptionsHT.Count - 1) As String
                ' Hashtable values come back in no defined order, so the joined names may not
                ' follow the configured order.
                CaptionsHT.Values.CopyTo(Names, 0)
                Dim Caption As String = ""
                ' Missing names are stored as their captions, and a caption is used as the key
                ' when no translation exists.
                If CaptionsHT.Count > 1 Then
                    Caption = GetCaptionByKey("BW2ChartError_ColumnsDoesntExist")
                    Caption = Replace(Caption, "[{ColumnNames}]", Join(Names, ", "))
                Else
                    Caption = GetCaptionByKey("BW2ChartError_ColumnDoesntExist")
                    Caption = Replace(Caption, "[{ColumnName}]", Names(0))
                End If
                SetException(Caption, Serie, True)
            End If
        End Sub
        Private Sub RefreshLocal()
            Try
                ' Refresh the local objects
                ' And refresh
                OnResize(Position, Size)
                UpdateTB()
                Me.Refresh()
            Catch ex As Exception
                m_Portal.Trace.BW2Trace(ex, Me)
            End Try
        End Sub

        ''' <summary>
        ''' KeepTable True reuses tables already loaded and queries only series that have none.
        ''' </summary>
        Public Sub RefreshDataLocal()
            RefreshDataInner(True)
        End Sub

        Public Overrides Sub OnRefreshData()
            MyBase.OnRefreshData()
            ' A full refresh always queries the database again and rebuilds translations.
            RefreshDataInner(False)
        End Sub

        Private Sub RefreshDataInner(KeepTable As Boolean)
            Try
                m_Application.Hourglass()
                ' The exception flags are reset before loading so errors from an earlier refresh
                ' do not carry over.
                m_ChartException = False
                ' The X nodes are rebuilt before GetData because a time scale builds one statement
                ' per node.
                m_Axes.m_X.m_Nodes.Clear()
                If m_Style = Style.TimeScale Then
                    ' Assigns the X Axis before the series assign
                    ' the legend & origin tables.
                    m_Axes.m_X.SetNodes(m_TimeScale_StartDate)
                End If
                For I = 0 To Series.Count - 1
                    ' Fetch the data for each serie
                    Dim Serie As ChartSeries.Serie
                    Serie = Series.Item(I)
                    Serie.m_ChartException = False
                    If Serie.m_Enabled Then
                        GetData(Serie, KeepTable)
                    End If
                Next
                ' Set the axes substructures
                SetInternalStructure()
                ' Determine how the series must be drawn
                ' Set the series LegendEntry, ColorHint
                SetSeries()
                ' Refresh
                RefreshLocal()
            Catch ex As Exception
                m_Portal.Trace.BW2Trace(ex, Me)
            Finally
                ' This is in Finally so the hourglass is always ended, even when loading fails.
                m_Application.EndHourglass()
            End Try
        End Sub
        ''' <summary>
        ''' A chart with no series counts as empty.
        ''' </summary>
        Private Function IsEmpty() As Boolean
            ' The chart is not empty if one serie 
            ' is available
            For I = 0 To Series.Count - 1
                If IsAvailable(Series.Item(I)) Then
                    Return False
                End If
            Next
            Return True
        End Function
        Private Sub GetFieldsInner(Columns As ChartSeries.Serie.Columns, Fields As ArrayList, AddedFields As HashSet(Of String))
            For ColIdx = 0 To Columns.Count - 1
                Dim Col As ChartSeries.Serie.Columns.Column = Columns(ColIdx)
                If Not AddedFields.Contains(Col.m_Name) Then
                    Fields.Add(Col.m_Name)
                    AddedFields.Add(Col.m_Name)
                End If
            Next
        End Sub
        Private Function GetFields(Serie As ChartSeries.Serie) As ArrayList
            Dim Fields As ArrayList = New ArrayList()
            ' Names are deduplicated ignoring case, and the first spelling wins. The order
            ' category, data, value, pool sets the order of the added SELECT columns.
            Dim AddedFields As HashSet(Of String) = New HashSet(Of String)(System.StringComparer.InvariantCultureIgnoreCase)
            GetFieldsInner(Serie.ColumnsCategoryAxis, Fields, AddedFields)
            GetFieldsInner(Serie.ColumnsData, Fields, AddedFields)
            GetFieldsInner(Serie.ColumnsValueAxis, Fields, AddedFields)
            GetFieldsInner(Serie.m_ColumnsPool, Fields, AddedFields)
            Return Fields
        End Function
        ''' <summary>
        ''' Each item in the column list is expected to be either "Expression AS Column" or a table
        ''' specification.
        ''' </summary>
        Private Function AddColumnsToStatement(XName As String, SQL As String, Columns As ArrayList) As String
            ' Suppose any column currently specified 
            ' will be on the form 
            ' Expression as Column   or   Specification of Table
            Dim BeginColumns As Integer = 0
            Dim EndColumns As Integer = 0
            Dim Columnpart As String = GetColumnPart(SQL, BeginColumns, EndColumns)
            Dim AddedColumns As ArrayList = New ArrayList()

            Dim Columns2() As String = Split(Columnpart, ",")
            For I = 0 To Columns2.GetUpperBound(0)
                Dim E As String = Columns2(I).Trim
                If E <> "" Then
                    ' Existing items that contain "*" are dropped unless they also contain " AS ",
                    ' " IN " or "=". So in "SELECT * FROM t" the "*" is replaced by the field
                    ' list, while "COUNT(*) AS N" is kept. These checks are case-sensitive.
                    If E.IndexOf("*") = -1 OrElse E.IndexOf(" AS ") >= 0 OrElse E.IndexOf(" IN ") >= 0 OrElse E.IndexOf("=") >= 0 Then
                        AddedColumns.Add(E)
                    End If
                End If
            Next
            For I = 0 To Columns.Count - 1
                ' Make sure the column isn't already defined before adding
                ' it to the statement
                Dim Add As Boolean = True
                Dim n As String = CStr(Columns.Item(I)).Trim
                For j = 0 To AddedColumns.Count - 1
                    ' This is a plain, case-sensitive substring test. A field counts as present
                    ' when its name appears anywhere inside an existing item, so "Qty" is not
                    ' added when "SUM(Qty) AS Total" is already there.
                    If CStr(AddedColumns.Item(j)).IndexOf(n) <> -1 Then
                        Add = False
                        Exit For
                    End If
                Next
                If Add Then
                    AddedColumns.Add(n)
                End If
            Next
            If AddedColumns.Count > 0 Then
                Dim Cols(AddedColumns.Count - 1) As String
                For I = 0 To AddedColumns.Count - 1
                    Cols(I) = CStr(AddedColumns.Item(I))
                Next
                ' This keeps the text up to and including offset BeginColumns and everything from
                ' EndColumns on. Those offsets from GetColumnPart must bound exactly the column
                ' list being rebuilt.
                SQL = SQL.Substring(0, BeginColumns + 1) & " " & Join(Cols, ", ") & " " & SQL.Substring(EndColumns)
            End If
            Return SQL
        End Function
        ''' <summary>
        ''' The clauses are appended in the order SQL requires: WHERE, then GROUP BY, HAVING and
        ''' ORDER BY. Each fragment is added only when it is non-empty after trimming.
        ''' </summary>
        Friend Function GetStatement(Serie As ChartSeries.Serie, ReplaceFields As Boolean, Optional AdditionalWhere As String = "", Optional AdditionalGroupBy As String = "",
                                     Optional UseLastSelectedFilter As Boolean = True) As String
            Dim GeneralStatement As String = TrimString(Serie.m_SQLSelect)
            ' An empty SELECT gives an empty statement. Callers treat that as having nothing to
            ' load.
            If GeneralStatement = "" Then
                Return GeneralStatement
            End If
            ' Replace the translated variables in the SQL statement
            Dim XName As String = ""
            If Serie.ColumnsCategoryAxis.Count > 0 Then
                XName = Serie.ColumnsCategoryAxis(0).m_Name
            End If

            GeneralStatement = ReplaceSQL(GeneralStatement, True, Nothing)

            ' Add the columns to the statement
            If ReplaceFields Then
                Dim Fields As ArrayList
                Fields = GetFields(Serie)
                If Fields.Count > 0 Then
                    GeneralStatement = AddColumnsToStatement(XName, GeneralStatement, Fields)
                End If
            End If
            ' Replace the WHERE part of the statement
            Dim AllWhere As String = ""
            If AdditionalWhere <> "" Then
                ' The extra condition is wrapped in parentheses so any OR inside it cannot bind
                ' across the AND. For example, "a=1 OR b=2" with standard "c=3" gives "(a=1 OR
                ' b=2) AND ( c=3 )".
                AllWhere = "(" & AdditionalWhere & ")"
            End If
            Dim StandardWhere As String
            StandardWhere = TrimString(Serie.m_SQLWhere)
            If StandardWhere <> "" Then
                If AllWhere = "" Then AllWhere = "( " & StandardWhere & " )" Else AllWhere = AllWhere & " AND ( " & StandardWhere & " )"
            End If

            ' Add the selected filters
            If UseLastSelectedFilter AndAlso m_TBShowFilters Then
                Dim FiltersWhere As String
                FiltersWhere = m_DatabaseFilters.GetSelectedSQL
                If FiltersWhere <> "" Then
                    FiltersWhere = ReplaceFilter(FiltersWhere, Serie)
                    ' Add the filters 
                    If AllWhere = "" Then AllWhere = "( " & FiltersWhere & " )" Else AllWhere = AllWhere & " AND ( " & FiltersWhere & " )"
                End If
            End If
            If AllWhere <> "" Then GeneralStatement = GeneralStatement & " WHERE " & AllWhere

            ' Replace the GROUP BY part of the statement
            Dim AllGroupBy As String
            AllGroupBy = TrimString(Serie.m_SQLGroupBy)
            If AdditionalGroupBy <> "" Then
                ' The caller's GROUP BY columns are appended after the serie's own, separated by a
                ' comma.
                If AllGroupBy = "" Then AllGroupBy = AdditionalGroupBy Else AllGroupBy = AllGroupBy & ", " & AdditionalGroupBy
            End If
            If AllGroupBy <> "" Then GeneralStatement = GeneralStatement & " GROUP BY " & AllGroupBy
            ' Replace the HAVING part of the statement
            Dim AllHaving As String
            AllHaving = TrimString(Serie.m_SQLHaving)
            If AllHaving <> "" Then GeneralStatement = GeneralStatement & " HAVING " & AllHaving

            ' Replace the ORDER BY part of the statement
            Dim AllOrderBy As String
            AllOrderBy = TrimString(Serie.m_SQLOrderBy)
            If AllOrderBy <> "" Then GeneralStatement = GeneralStatement & " ORDER BY " & AllOrderBy

            ' A nonzero Count converts to True here.
            If m_SQLAdditionalRestrictionsHT.Count Then

                ' Ajoute les SQLAdditionalRestrictions
                For Each SQLAdditionalRestriction In m_SQLAdditionalRestrictionsHT

                    Dim Value As String
                    Value = SQLAdditionalRestriction.Value
                    If Value = "" Then
                        ' An empty restriction value becomes "1=1", so the surrounding WHERE text
                        ' stays valid SQL but does not filter anything.
                        GeneralStatement = Replace(GeneralStatement, "[{" & SQLAdditionalRestriction.Key & "}]", "1=1")
                    Else
                        GeneralStatement = Replace(GeneralStatement, "[{" & SQLAdditionalRestriction.Key & "}]", Value)
                    End If

                Next SQLAdditionalRestriction

            End If

            ' Removes all not replaced additional restrictions by the user
            GeneralStatement = ReplaceSQL(GeneralStatement, True, Nothing)

            ' Any "[{...}]" placeholder still left becomes "1=1", so its condition no longer
            ' restricts the rows. InStr is 1-based, so for "a [{X}] b" i1 is 3 and i2 is 6, and
            ' Substring(2, 5) gives "[{X}]". Replace then removes every copy of that placeholder
            ' in one pass. A "[{" with no later "}]" ends the loop and is left in the statement.
            While InStr(GeneralStatement, "[{", CompareMethod.Text) > 0
                Dim AdditionalRestriction As String
                Dim i1 As Integer
                Dim i2 As Integer
                i1 = InStr(GeneralStatement, "[{", CompareMethod.Text)
                i2 = InStr(i1, GeneralStatement, "}]", CompareMethod.Text)
                If i2 <= 0 Then Exit While
                AdditionalRestriction = GeneralStatement.Substring(i1 - 1, i2 - i1 + 2)
                GeneralStatement = Replace(GeneralStatement, AdditionalRestriction, "1=1")
            End While

            Return GeneralStatement
        End Function
        Private Sub GetData(Serie As ChartSeries.Serie, KeepTable As Boolean)
            ' Get the data based on filters
            ' set on the series and on the general
            ' filters
            ' Mention if all entries on one or many
            ' specific serie are null
            ' Stores the columns data
            '---
            SetAvailableColumns(Serie, KeepTable)
            ' only goes to the database is the series
            ' are enabled
            ' the series is not added by code
            If Not Serie.m_AddedByCode Then

                ' the origin table has not been assigned before

                ' OR
                ' it has put to the KeepTable False
                If Serie.m_OriginTables Is Nothing OrElse KeepTable = False Then
                    ' Translated names are cleared before a reload because TranslateTable builds
                    ' them again against the new table.
                    Serie.m_ColumnsAvailable.ResetTranslatedNames()
                    Serie.m_ColumnsPool.ResetTranslatedNames()
                    Serie.ColumnsCategoryAxis.ResetTranslatedNames()
                    Serie.ColumnsValueAxis.ResetTranslatedNames()
                    Serie.ColumnsData.ResetTranslatedNames()
                    ' does not allow the assignation of 
                    ' locked and unlocked columns
                    If Not Serie.m_OriginTables Is Nothing Then
                        ' Unlinks the tables and the series
                        System.Array.Clear(Serie.m_OriginTables, 0, Serie.m_OriginTables.Length)
                        Serie.m_OriginTables = Nothing
                    End If
                    If Not Serie.m_OriginOLAPTables Is Nothing Then
                        ' Unlinks the tables and the series
                        System.Array.Clear(Serie.m_OriginOLAPTables, 0, Serie.m_OriginOLAPTables.Length)
                        Serie.m_OriginOLAPTables = Nothing
                    End If
                    ' The table is now unassigned and can so be changed
                    ' Exemple of SQL: "SELECT * FROM products"
                    '---
                    ' Translates the SQL in serie cation
                    ' The SQL can contains string variables
                    ' These variables must be translate
                    If Serie.m_SQLSelect = "" Then
                        ' The old tables have already been released at this point. A serie whose
                        ' SELECT is empty therefore ends with no tables and is skipped without an
                        ' error.
                        Exit Sub
                    End If
                    '---
                    ' Stores the Origin Tables
                    ' that will be used.

                    If m_Style = Style.TimeScale Then
                        ' Read from multiple continued tables
                        If Serie.ColumnsCategoryAxis.Count > 0 Then
                            Dim CategoryAxisColumn As String = Serie.ColumnsCategoryAxis(0).m_Name
                            Dim TotalTables As Integer
                            TotalTables = m_Axes.m_X.Count
                            Dim Statements(TotalTables - 1) As String
                            For I = 0 To TotalTables - 1
                                Dim IDate As Date = CDate(m_Axes.m_X(I).m_Value)
                                Dim Where1 As String = ""
                                Dim Where3 As String
                                Dim TimeBegin As String = ""
                                Dim TimeEnd As String = ""
                                Select Case m_Axes.m_X.m_Type
                                    Case ChartAxes.Axis.X.Type.Year
                                        ' On a Year axis each node covers a whole month, from
                                        ' 'yyyyMM01' to that month's last day. For a February node
                                        ' in a leap year the range ends on day 29. All other axis
                                        ' types cover a single day, so the begin and end are the
                                        ' same literal.
                                        TimeBegin = "'" & IDate.Year & Format(IDate.Month, "00") & "01" & "'"
                                        TimeEnd = "'" & IDate.Year & Format(IDate.Month, "00") & Format(Date.DaysInMonth(IDate.Year, IDate.Month), "00") & "'"
                                    Case Else
                                        TimeBegin = "'" & IDate.Year & Format(IDate.Month, "00") & Format(IDate.Day, "00") & "'"
                                        TimeEnd = TimeBegin
                                End Select
                                ' Both bounds are inclusive, and the values are compared as quoted
                                ' yyyyMMdd literals.
                                Where1 = CategoryAxisColumn & " >= " & TimeBegin & " AND " & CategoryAxisColumn & " <= " & TimeEnd
                                Where3 = GetStatement(Serie, True, Where1)
                                Statements(I) = Where3
                            Next
                            Dim ArrOrigin As OblaTec.BW2Browser.Tools.Table()
                            Try
                                ArrOrigin = GetTables(Statements)
                            Catch ioex As OblaTec.BW2Global.BW2IOException
                                Try
                                    ArrOrigin = GetTables(Statements)
                                Catch
                                    DataIOException(ioex)
                                    ' Exiting leaves m_OriginTables as Nothing, so the table loop
                                    ' below is never reached for this serie.
                                    Exit Sub
                                End Try
                            Catch ex As Exception
                                DataException(ex)
                                Exit Sub
                            End Try
                            ' The tables are assigned only after the whole batch has loaded.
                            Serie.m_OriginTables = ArrOrigin
                        Else
                            Exit Sub
                        End If
                    Else
                        '---
                        ' Read the Table
                        Dim Statement As String
                        Statement = GetStatement(Serie, True)
                        Dim Origin As Table
                        Try
                            Origin = GetTable(Statement)
                        Catch ioex As OblaTec.BW2Global.BW2IOException
                            Try
                                Origin = GetTable(Statement)
                            Catch
                                DataIOException(ioex)
                                Exit Sub
                            End Try
                        Catch ex As Exception
                            DataException(ex)
                            Exit Sub
                        End Try
                        ReDim Serie.m_OriginTables(0)
                        Serie.m_OriginTables(0) = Origin
                    End If

                End If

            End If

            For TableIdx As Integer = 0 To Serie.m_OriginTables.GetUpperBound(0)

                Dim Origin As Table = Serie.m_OriginTables(TableIdx)
                Serie.m_ColumnsAvailable.ResetDatatypes(Origin)
                Serie.m_ColumnsPool.ResetDatatypes(Origin)
                Serie.ColumnsCategoryAxis.ResetDatatypes(Origin)
                Serie.ColumnsValueAxis.ResetDatatypes(Origin)
                Serie.ColumnsData.ResetDatatypes(Origin)
                ' translate the tables, only if the origin table was assigned
                ' in the current procedure
                ' Adds the new concatenated name to the related columns
                ' so the user can use a length when appending more than one
                ' value in the legend
                If IsAvailable(Serie) AndAlso Not Serie.m_AddedByCode AndAlso KeepTable = False Then
                    TranslateTable(Origin, Serie.m_ColumnsPool)
                    TranslateTable(Origin, Serie.ColumnsCategoryAxis)
                    TranslateTable(Origin, Serie.ColumnsValueAxis)
                End If

            Next
            ' the origin tables are the same for all of the chart
            ' a serie is available if the origintable was set
            ' shows the legend and follow the availability of the serie


            If Serie.ColumnsCategoryAxis.Count <= 0 AndAlso Serie.ColumnsData.Count <= 0 Then
                ' Warns the user that the columns have 
                ' not been set
                SetException("BW2ChartError_SpecifyColumns", Serie, True)
                Exit Sub
            End If

            ' check if the data are available
            ' if the Serie is available because enabled
            ' and if the Serie contains data
            If Serie.HasData Then
                CheckColumnsExists(Serie)
                ' Refresh the Datatype because some Tables
                ' optimize the datatypes when reading data
                ' from databases
                ' so it's not even warms the user
                ' just conserve the original datatype
                If Not KeepTable Then
                    For ColumnIdx = 0 To Serie.ColumnsData.Count - 1
                        ' Make sure the datatypes are numeric
                        Select Case Serie.ColumnsData(ColumnIdx).m_Datatype
                            Case BW2Global.DataTypeEnum.tString,
                                BW2Global.DataTypeEnum.tString, BW2Global.DataTypeEnum.tDate
                                Dim Caption As String
                                Caption = GetCaptionByKey("BW2ChartError_ValueIsNotNumeric")
                                Caption = Replace(Caption, "[{ValueType}]", Serie.ColumnsData(ColumnIdx).m_Datatype.ToString)
                                SetException(Caption, Serie, True)
                                Exit Sub
                        End Select
                    Next
                End If
            End If
        End Sub
        Private Sub TranslateTable(Table As OblaTec.BW2Browser.Tools.Table, Columns As ChartSeries.Serie.Columns)
            For ColumnIdx = 0 To Columns.Count - 1
                Dim Column As ChartSeries.Serie.Columns.Column = Columns(ColumnIdx)
                ' Only ID columns that are present in the table get a translated companion column.
                If Column.m_IsIDColumn AndAlso Table.Columns.Exists(Column.m_Name) Then

                    If TrimStringSimple(Column.m_TranslatedName) <> "" AndAlso Table.Columns.Exists(Column.m_TranslatedName) Then
                        ' Since the table is recreated, related column
                        ' can be translated several times, make sure
                        ' the column hasn't already been translated
                        If Not Table.Columns.Column(Column.m_TranslatedName).IsRelated() Then
                            ' Resets the format
                            Try
                                Table.Columns.RefreshRelated(Column.m_TranslatedName, Column.m_Name, Table.Columns.Column(Column.m_TranslatedName).Index, Column.m_TranslationFormat, "",
                                                          m_Portal, "", BW2Global.DataTypeEnum.tString)
                            Catch ex As Exception
                                ' If the conversion fails, the error is traced and the remaining
                                ' columns are still processed.
                                m_Portal.Trace.BW2Trace(ex, Me)
                            End Try
                        Else
                            Table.Columns.Column(Column.m_TranslatedName).Translate(Column.m_TranslationFormat, "", "")
                        End If
                    Else
                        ' Creates the name for the concatened column
                        Column.m_TranslatedName = Columns.CreateTranslatedName(Table, Column.m_Name)
                        Table.Columns.AddRelated(Column.m_TranslatedName, Column.m_Name, Column.m_TranslationFormat, "", m_Portal, "", BW2Global.DataTypeEnum.tString)
                    End If

                End If
            Next
        End Sub

        Private Sub SetSeries()
            Dim IsBarStyle As Boolean = False ' Stores wether the chart must be rendered as barstyle (i.e. column/row/bar)
            Dim ToDraw As Boolean = False ' Are there any series that has to be draw?

            If IsEmpty() Then
                ' does nothing if none of the series are available
                Exit Sub
            End If

            For I = 0 To Series.Count - 1
                Dim Serie As ChartSeries.Serie
                Serie = Series.Item(I)
                If IsAvailable(Serie) Then

                    ' Asign the polygonal case
                    If Serie.RenderHint.Renderer.m_IsAxisRenderer Then
                        ToDraw = True
                    End If

                    ' Assigns the bar case
                    If Serie.RenderHint.Renderer.m_IsBarStyle Then
                        IsBarStyle = True
                    End If

                End If
            Next

            ' the bar style if the barstyle is true or 
            ' if the X axis has multiple levels
            If m_Axes.m_X.m_Nodes.MaxLevel > 1 Then
                m_Axes.m_IsBarStyle = True
            Else
                m_Axes.m_IsBarStyle = IsBarStyle
            End If

            ' The axes are drawn only when at least one available serie uses an axis renderer.
            m_Axes.m_ToDraw = ToDraw
            ' This is called after both flags are set because it resets the grid from them.
            m_Axes.SetAxis() ' Reset the multiple series grid

            ' Sets the Legend and assign
            ' the colors
            SetLegendAndColors()

        End Sub
        Private Sub SetInternalStructure()
            'The data node class receives the data from a serie
            'and adds it to the internal structure
            '---
            Dim LegendEntries As Nodes = New Nodes()
            ' The legend comes from its own SQL only on a time scale with a non-empty legend
            ' statement. Otherwise an empty list is passed in and filled per row.
            If m_Style = Style.TimeScale AndAlso m_TimeScale_Legend_SQL <> "" Then
                LegendEntries = GetLegendEntriesFromSQL()
            End If
            ' Add the nodes for the legend 
            ' and for the X Axis
            For SerieIdx = 0 To Series.Count - 1
                Dim Serie As ChartSeries.Serie = Series.Item(SerieIdx)
                Select Case m_Style
                    Case Style.Normal
                        SetEntries_Normal(Serie)
                    Case Style.TimeScale
                        SetEntries_TimeScale(Serie, LegendEntries)
                End Select
            Next

            If m_Style = Style.Normal Then m_Axes.m_X.SetNodes()
            ' Add the datarows
            ' Sets the legend entries


            For SerieIdx = 0 To Series.Count - 1
                Dim Serie As ChartSeries.Serie = Series.Item(SerieIdx)

                ' For timescale, the legends must simply assign
                ' the Nodes corresponding to a list of Legends
                ' Example: the consommation instead of prdouction
                ' must have the same legend nodes as the average
                ' the sequence of Legend Nodes has been previously
                ' set
                If m_Style = Style.TimeScale Then
                    ' On a time scale every serie gets the chart-wide legend list instead of the
                    ' nodes gathered for it.
                    Serie.m_Legend.m_Nodes = LegendEntries
                End If
                SetDatarows(Serie)

            Next
        End Sub
        Private Sub SetEntries_TimeScale(Serie As ChartSeries.Serie, ByRef LegendEntries As Nodes)
            Serie.m_KeyValuePair.Clear()
            Serie.m_Legend.m_Nodes.Clear()
            Serie.m_X.m_Nodes.Clear()

            ' Does nothing if the series is not available
            If IsAvailable(Serie) Then

                ' assigns the category axis from the main chart
                ' and not from the Series
                Serie.m_X.m_Nodes = m_Axes.m_X.m_Nodes.Clone()

                ' the TimeScale_Legend_SQL contains the Legend
                ' at which the time of obs
                ' the legend to assign. The key of the pairs must
                ' be only composed with 1 legend
                ' and the attribute only takes the selcted legend
                ' in the list
                Dim LookAtLegend As Boolean = m_TimeScale_Legend_SQL <> ""

                ' Browse the Origin Tables
                For TableIdx As Integer = 0 To Serie.m_OriginTables.GetUpperBound(0)

                    ' Browse the origin data table
                    ' the first table assignes the Category
                    ' Axis and the Legend. The other table
                    ' only append the data value to the 
                    ' existant information assigned
                    ' This was set as a Pre-Condition and not
                    ' yet verified
                    Dim Origin As Table = Serie.m_OriginTables(TableIdx)
                    Dim OriginOLAP As Grid.OLAPTable = Nothing
                    If Not Serie.m_OriginOLAPTables Is Nothing AndAlso Serie.m_OriginOLAPTables.Length > TableIdx Then
                        OriginOLAP = Serie.m_OriginOLAPTables(TableIdx)
                    End If

                    ' Rows from every table are accumulated into the same key map.
                    For I = 0 To Origin.RowCount - 1
                        '---
                        ' Get the key
                        Dim S_Key As String
                        S_Key = GetFormattedKey(Origin, I, Serie.ColumnsCategoryAxis)
                        '---
                        ' get the Legend key
                        Dim S_LegendKey As String
                        S_LegendKey = GetFormattedLegendKey(Serie, Origin, I)
                        '---
                        ' set a key
                        Dim SetKey As String = S_Key & m_DefaultSeperator & S_LegendKey

                        '---
                        ' Get the value
                        Dim D_Data As Decimal
                        D_Data = GetValue(Serie, Origin, I, OriginOLAP, S_Key, S_LegendKey)
                        '---
                        ' Set the value
                        ' In this function don't make up the total
                        ' for the legend value
                        If Serie.m_KeyValuePair.ContainsKey(SetKey) Then
                            ' Rows with the same category and legend are summed, not overwritten.
                            Serie.m_KeyValuePair.Item(SetKey) = CDec(Serie.m_KeyValuePair.Item(SetKey)) + D_Data
                        Else
                            Serie.m_KeyValuePair.Add(SetKey, D_Data)
                        End If
                        '---
                        ' when using the timescale, the legend 
                        '  is set on the series, not on the chart
                        '---
                        ' Add the node to the X Axis
                        ' if X Axis is a timescale, then the categories
                        ' have already been assigned when the chart was loaded
                        '---
                        ' Add the node to the legend
                        ' do not add to the legend if legend entries
                        ' exists

                        ' Assume there is only one ValueAxis
                        ' if there are more than one, then the legend is hidden
                        ' otherwise the legend displays by serie from
                        ' timescale
                        If Not LookAtLegend AndAlso Serie.ColumnsValueAxis.Count > 0 Then
                            AddNode(Serie.m_Legend.m_Nodes, Serie.ColumnsValueAxis, Origin, I, LegendEntries)
                        End If
                    Next
                Next
                ' sorts the X Axis, not the legend, since
                ' the consistency between the legend
                ' and all of the Series has already
                ' been set

                If Not LookAtLegend Then
                    CheckLegend(Serie)
                End If

            End If

            '---
            ' No sort is done when assigning the legend
        End Sub
        Private Sub SetEntries_Normal(Serie As ChartSeries.Serie)
            Serie.m_KeyValuePair.Clear()
            Serie.m_Legend.m_Nodes.Clear()
            Serie.m_X.m_Nodes.Clear()

            ' Does nothing if the series is not available
            If IsAvailable(Serie) Then

                '---
                ' Not using timescale mode
                ' Browse the Origin Table
                Dim Origin As Table
                Origin = Serie.m_OriginTables(0)
                Dim OriginOLAP As Grid.OLAPTable = Nothing
                If Not Serie.m_OriginOLAPTables Is Nothing AndAlso Serie.m_OriginOLAPTables.Length > 0 Then
                    OriginOLAP = Serie.m_OriginOLAPTables(0)
                End If
                For I = 0 To Origin.RowCount - 1
                    '---
                    ' Get the key
                    Dim S_Key As String
                    S_Key = GetFormattedKey(Origin, I, Serie.ColumnsCategoryAxis)
                    '---
                    ' get the Legend key
                    Dim S_LegendKey As String
                    S_LegendKey = GetFormattedLegendKey(Serie, Origin, I)
                    '---
                    ' set a key
                    Dim SetKey As String
                    SetKey = S_Key & m_DefaultSeperator & S_LegendKey
                    '---
                    ' Get the value
                    Dim D_Data As Decimal
                    D_Data = GetValue(Serie, Origin, I, OriginOLAP, S_Key, S_LegendKey)
                    '---
                    ' Set the value
                    ' In this function don't make up the total
                    ' for the legend value
                    If Serie.m_KeyValuePair.ContainsKey(SetKey) Then
                        ' Duplicate category and legend pairs are added together.
                        Serie.m_KeyValuePair.Item(SetKey) = CDec(Serie.m_KeyValuePair.Item(SetKey)) + D_Data
                    Else
                        Serie.m_KeyValuePair.Add(SetKey, D_Data)
                    End If

                    ' Add the node is added

                    AddNode(Serie.m_X.m_Nodes, Serie.ColumnsCategoryAxis, Origin, I, Nothing)
                    If Serie.ColumnsValueAxis.Count > 0 Then
                        AddNode(Serie.m_Legend.m_Nodes, Serie.ColumnsValueAxis, Origin, I, Nothing)
                    End If

                Next
                ' Sorting is needed only when there is more than one node.
                If Serie.m_X.Count > 1 Then
                    ' Sorts the index in case the astable was the index
                    Serie.m_X.m_Nodes.Sort()
                End If
                '---
                ' Checks the xml for the consistancy
                CheckLegend(Serie)

            End If

        End Sub
        Private Sub SetDatarows(Serie As ChartSeries.Serie)
            ' set the graph values
            If IsAvailable(Serie) Then

                Dim DataRowsTB As Table
                Try
                    ' Creates the table
                    DataRowsTB = New Table()

                    ' Create the columns
                    ' Mention if both ColumnCaIndex and ColumnY
                    ' were set
                    Dim ColumnsCAIdx As Integer = -1
                    If Serie.ColumnsCategoryAxis.Count > 0 Then
                        Dim CategoryAxis As String = ""
                        For I As Integer = 0 To Serie.ColumnsCategoryAxis.Count - 1
                            If CategoryAxis <> "" Then
                                ' Several category columns are joined into one name with the key
                                ' separator, for example "Year", separator, "Month".
                                CategoryAxis = CategoryAxis & m_KeySeparator
                            End If
                            CategoryAxis = CategoryAxis & Serie.ColumnsCategoryAxis(I).m_Name
                        Next
                        ' The value loop below starts at column 1, relying on this being the first
                        ' column added to the new table.
                        ColumnsCAIdx = DataRowsTB.Columns.Add(CategoryAxis, BW2Global.DataTypeEnum.tString).Index
                    Else
                        ColumnsCAIdx = DataRowsTB.Columns.Add("INTERNAL_CategoryAxis", BW2Global.DataTypeEnum.tString).Index
                    End If
                    Dim ColumnsVAIdx As Integer = -1
                    ' Create the columns according to the type
                    ' of rendering, i.e, Pivot or Series evlol.
                    '   Renderer.Rendered.        Pivot Table, add a column 
                    '   for each legend
                    If Serie.HasLegend Then
                        ' Each legend key becomes its own value column, named by the key so that
                        ' it matches the key map lookup.
                        For I As Integer = 0 To Serie.m_Legend.Count - 1
                            Dim ColumnName As String
                            ColumnName = Serie.m_Legend.Item(I).Key
                            DataRowsTB.Columns.Add(ColumnName, BW2Global.DataTypeEnum.tInteger)
                        Next
                    ElseIf Serie.ColumnsData.Count > 0 Then
                        ' Create the columns from the valuecolumns
                        Dim valueaxis As String = ""
                        For I As Integer = 0 To Serie.ColumnsData.Count - 1
                            If valueaxis <> "" Then
                                valueaxis = valueaxis & m_KeySeparator
                            End If
                            valueaxis = valueaxis & Serie.ColumnsData(I).m_Name
                        Next
                        ColumnsVAIdx = DataRowsTB.Columns.Add(valueaxis, BW2Global.DataTypeEnum.tInteger).Index
                    End If

                    Dim columscount As Integer = Serie.m_X.Count
                    If columscount > 0 AndAlso ColumnsCAIdx <> -1 Then

                        If Serie.HasLegend OrElse ColumnsVAIdx <> -1 Then
                            ' Browse the entries 
                            ' Adds the content to the structure
                            DataRowsTB.Rows.Add(columscount)
                            For I As Integer = 0 To Serie.m_X.Count - 1
                                Dim Key_I As String
                                Key_I = Serie.m_X.Item(I).Key
                                DataRowsTB.SetValue(I, ColumnsCAIdx, Key_I)

                                For J As Integer = 1 To DataRowsTB.Columns.Count - 1
                                    '---
                                    ' Split the Key into its components
                                    Dim Key_J As String
                                    Key_J = TrimStringSimple(DataRowsTB.Columns.Column(J).Name)
                                    '---
                                    ' find the corresponding key value in the keyvaluepair 
                                    Dim SearchKey As String
                                    SearchKey = Key_I & m_DefaultSeperator & Key_J
                                    If Serie.m_KeyValuePair.ContainsKey(SearchKey) Then
                                        DataRowsTB.SetValue(I, J, CDec(Serie.m_KeyValuePair.Item(SearchKey)))
                                    Else
                                        ' Decimal.MinValue marks a category and legend pair with
                                        ' no row, so it stays distinct from a real zero.
                                        DataRowsTB.SetValue(I, J, Decimal.MinValue)
                                    End If

                                Next
                            Next
                            Serie.m_Datarows.Clear()
                            If Not Serie.HasLegend Then
                                ' Without a legend there is a single datarow, labelled with the
                                ' joined value column name.
                                Serie.m_Datarows.Add(DataRowsTB, ColumnsCAIdx, ColumnsVAIdx, DataRowsTB.Columns.Column(ColumnsVAIdx).Name)

                            Else
                                ' Assign the DataRows building from the Legend key
                                ' no renderer value is specified
                                For I As Integer = 0 To Serie.m_Legend.Count - 1
                                    Dim LegendKey As String
                                    Dim LegendCaption As String
                                    LegendKey = Serie.m_Legend.Item(I).Key
                                    LegendCaption = Serie.m_Legend.Item(I).Caption


                                    If DataRowsTB.Columns.Exists(LegendKey) Then
                                        Serie.m_Datarows.Add(DataRowsTB, ColumnsCAIdx, DataRowsTB.Columns.Column(LegendKey).Index, LegendCaption)
                                    End If
                                Next
                            End If

                        End If
                    End If
                Catch ex As Exception
                    ' Errors are reported on the serie instead of stopping the other series.
                    SetException(ex, Serie, False)
                End Try
            End If
        End Sub

    End Class

End Namespace
