' Keeps the distinct values of one grid column, each with a caption, a selected flag and a flag
' for whether it appears in the current cube data, and turns the deselected ones into an SQL
' restriction. The constructor copies the filter column's settings and loads the values from its
' table. The selection methods then change flags through the private SelectValue, which also keeps
' the count of deselected values that IsFiltered reads. GetRestriction builds the NOT IN clause
' from that state. The user-settings methods save and restore the selected flags under a key built
' from the grid GUID and the header's field name.
Imports OblaTec.BW2Browser.Controls.Grid
Imports OblaTec.BW2Browser.BusinessObjects.Cube
Imports OblaTec.BW2Browser.Tools

Namespace Controls.Grid.Filters
    Public Class ColumnFilter
        Private m_Name As String = ""
        Private m_AliasName As String = ""
        Private m_Table As Table
        Private m_IDColumn As String = ""
        Private m_CaptionColumn As String = ""
        Private m_BrowseGUID As String = ""
        Private m_BrowseRestriction As String = ""
        Private m_Header As TGHeaders.TGHeader = Nothing
        ''' <summary>
        ''' Values keyed by their Long ID, holding ColumnValue structures; these are value copies,
        ''' so every change must be written back with m_Data(ID) = Info to take effect.
        ''' </summary>
        Private m_Data As New Hashtable
        ''' <summary>
        ''' Number of values currently deselected; it starts at 0 because InitData selects every
        ''' value, and only SelectValue changes it.
        ''' </summary>
        Private m_FilteredValuesCount As Integer = 0
        ''' <summary>
        ''' Set on the first call that asks for only empty values, so the cube query in
        ''' GetValuesTable runs at most once per filter.
        ''' </summary>
        Private m_ValuesInitialized As Boolean = False
        Private m_ShowEmptyValues As Boolean = False
        Private m_FilterRestriction As String = ""

        ''' <summary>
        ''' HasValue tells whether the value was found in the cube data loaded by SelectValues;
        ''' Changed is a transient marker set by SelectValue and cleared before the value is stored.
        ''' </summary>
        Public Structure ColumnValue
            Public ID As Long
            Public Caption As String
            Public IsSelected As Boolean
            Public HasValue As Boolean
            Public Changed As Boolean
        End Structure

        ''' <summary>
        ''' Copies the filter column's settings, then loads all values at once, so the header must
        ''' already have its grid and formats set.
        ''' </summary>
        Friend Sub New(ByVal Header As TGHeaders.TGHeader, ByVal CubeFilterColumn As FilterColumn)
            m_Header = Header
            m_Name = CubeFilterColumn.Name
            m_AliasName = CubeFilterColumn.AliasName
            m_Table = CubeFilterColumn.Table
            m_IDColumn = CubeFilterColumn.IDColumn
            m_CaptionColumn = CubeFilterColumn.CaptionColumn
            m_BrowseGUID = CubeFilterColumn.BrowseGUID
            m_BrowseRestriction = CubeFilterColumn.SQLWhere
            m_FilterRestriction = CubeFilterColumn.SQLFilterRestriction

            InitData()
        End Sub

        ''' <summary>
        ''' Reads one value per row of the column table; every value starts selected and without a
        ''' cube value. A repeated ID throws, since it is the hashtable key. Without a caption
        ''' column the caption is the portal cache text for the ID, and both paths pass through the
        ''' header's ValueFormat.
        ''' </summary>
        Private Sub InitData()
            If m_Table IsNot Nothing Then
                Dim ID As Long
                Dim Caption As String
                Dim Info As ColumnValue

                For i As Integer = 0 To m_Table.RowCount - 1
                    ID = CLng(m_Table.GetValue(i, m_IDColumn))

                    If m_Data.ContainsKey(ID) Then
                        Throw New Exception("ID " & ID.ToString & " already exists")
                    Else
                        Caption = ""
                        If m_CaptionColumn <> "" Then
                            Dim oCaption = m_Table.GetValue(i, m_CaptionColumn)
                            Caption = m_Header.m_TG.GetFormattedText(oCaption, m_Header.ValueFormat)
                        Else
                            Caption = m_Header.m_TG.m_Portal.Cache.GetItemText(ID, m_Header.m_TranslateFormat)
                            Caption = m_Header.m_TG.GetFormattedText(Caption, m_Header.ValueFormat)
                        End If

                        Info.ID = ID
                        Info.Caption = Caption
                        Info.IsSelected = True
                        Info.HasValue = False

                        m_Data.Add(ID, Info)
                    End If
                Next
            End If
        End Sub

        ''' <summary>
        ''' Errors are ignored, so a second call, when m_Data is already Nothing, still returns
        ''' quietly.
        ''' </summary>
        Public Sub Dispose()
            On Error Resume Next

            m_Header = Nothing
            m_Table = Nothing
            m_Data.Clear()
            m_Data = Nothing
        End Sub

        ''' <summary>
        ''' Restores selected flags saved by SaveUserSettings. Saved IDs no longer in m_Data are
        ''' skipped, and values missing from the saved table keep their current flag. Nothing
        ''' happens when the grid has no GUID.
        ''' </summary>
        Public Sub LoadUserSettings(ByVal ControlSettings As IUserSetting)
            Dim GUID As String = m_Header.m_TG.GUID

            If GUID <> "" Then
                ' The setter acts only when turning the flag on, so this just resets it without
                ' selecting anything.
                ShowEmptyValues = False

                If ControlSettings.KeyExists(GUID & m_Header.FieldName & "FilterDataMarks") Then
                    Dim Table As Table = ControlSettings.GetTable(GUID & m_Header.FieldName & "FilterDataMarks")
                    Dim Info As ColumnValue

                    For i As Integer = 0 To Table.RowCount - 1
                        Dim ID As Long = CLng(Table.GetValue(i, "ID"))

                        If m_Data.ContainsKey(ID) Then
                            ' Goes through SelectValue so the deselected count stays in step; only
                            ' real changes are written back.
                            Info = SelectValue(CType(m_Data(ID), ColumnValue), CBool(Table.GetValue(i, "IsSet")))
                            If Info.Changed Then
                                Info.Changed = False
                                m_Data(ID) = Info
                            End If
                        End If
                    Next
                End If
            End If
        End Sub

        ''' <summary>
        ''' Stores one row per value with its ID and selected flag; an empty filter still stores an
        ''' empty table, replacing earlier marks. The empty-values flag is stored as False.
        ''' </summary>
        Public Sub SaveUserSettings(ByVal ControlSettings As IUserSetting)
            Dim GUID As String = m_Header.m_TG.GUID

            If GUID <> "" Then
                ControlSettings.SetValue(GUID & m_Header.FieldName & "FilterDataShowEmptyValues", False)

                Dim Table As New Table()
                Table.Columns.Add("ID", BW2Global.DataTypeEnum.tLong)
                Table.Columns.Add("IsSet", BW2Global.DataTypeEnum.tBoolean)

                If m_Data.Count > 0 Then
                    ' All rows are created up front and filled by a running index in the
                    ' hashtable's key order.
                    Table.Rows.Add(m_Data.Count)
                    Dim Info As ColumnValue
                    Dim Row As Integer = 0

                    For Each ID As Object In m_Data.Keys
                        Info = CType(m_Data(ID), ColumnValue)

                        Table.SetValue(Row, "ID", Info.ID)
                        Table.SetValue(Row, "IsSet", Info.IsSelected)

                        Row += 1
                    Next
                End If

                ControlSettings.SetValue(GUID & m_Header.FieldName & "FilterDataMarks", Table)
            End If
        End Sub

        Public ReadOnly Property BrowseGUID() As String
            Get
                Return m_BrowseGUID
            End Get
        End Property

        Public ReadOnly Property BrowseRestriction() As String
            Get
                Return m_BrowseRestriction
            End Get
        End Property

        ''' <summary>
        ''' Turning the flag on selects every value that has no cube value yet; turning it off
        ''' changes no selection.
        ''' </summary>
        Public Property ShowEmptyValues() As Boolean
            Get
                Return m_ShowEmptyValues
            End Get
            Set(ByVal Value As Boolean)
                If m_ShowEmptyValues <> Value Then
                    m_ShowEmptyValues = Value
                    If m_ShowEmptyValues Then
                        SelectValues(m_ShowEmptyValues, False, True)
                    End If
                End If
            End Set
        End Property

        ''' <summary>
        ''' Queries the cube for the values of this header's field under the grid's current where
        ''' clause and aggregation, with the first measure header's field as the aggregated field.
        ''' Returns Nothing when the grid can't load cube data or the query throws.
        ''' </summary>
        Private Function GetValuesTable() As Table
            Dim TG As TreeGrid = m_Header.m_TG
            Dim strMessage As String = ""

            If Not TG.IsAbleToLoadCubeData(strMessage) Then
                Return Nothing
            End If

            Dim aSelect() As String = New String() {m_Header.FieldName}
            Dim RowGCHeader As Boolean = m_Header.m_Headers Is m_Header.m_TG.m_RowGCHeaders
            Dim aColumns() As String = TG.GetCubeFilterRows(aSelect)
            Dim OtherAggField As String = m_Header.m_TG.m_MeasuresHeaders(0).FieldName
            Dim CubeWhere As String = TG.GetCubeWhere(True)
            Dim Aggregation As String = TG.GetCubeAggregation()

            ' For a row header the filter rows are appended to the select list: with two filter
            ' rows, nLength is 0 and aSelect grows to upper bound 2, holding the field and then
            ' both rows.
            If RowGCHeader AndAlso aColumns IsNot Nothing Then
                Dim nLength As Integer = aSelect.GetUpperBound(0)

                ReDim Preserve aSelect(aColumns.GetUpperBound(0) + nLength + 1)

                For i As Integer = 0 To aColumns.GetUpperBound(0)
                    aSelect(nLength + 1 + i) = aColumns(i)
                Next
            End If

            Try
                ' Row headers pass everything as select fields with no column fields; other
                ' headers pass the filter rows as columns and the field as the select list.
                If RowGCHeader Then
                    Return m_Header.m_TG.GetCubeData(CubeWhere, OtherAggField, Aggregation, aSelect, Nothing)
                Else
                    Return m_Header.m_TG.GetCubeData(CubeWhere, OtherAggField, Aggregation, aColumns, aSelect)
                End If
            Catch ex As Exception
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' Returns a default ColumnValue, with ID 0 and every flag False, for an unknown ID instead
        ''' of throwing.
        ''' </summary>
        Default Public ReadOnly Property Item(ByVal ID As Long) As ColumnValue
            Get
                Dim v As New ColumnValue
                If m_Data.ContainsKey(ID) Then
                    v = CType(m_Data(ID), ColumnValue)
                End If
                Return v
            End Get
        End Property

        ''' <summary>
        ''' Builds a clause excluding every deselected value, or an empty string when all are
        ''' selected. For an internalid column the captions are listed, numbers as decimals and text
        ''' quoted with doubled single quotes; otherwise the numeric IDs are listed. With IDs 3 and
        ''' 7 deselected on column ProductID the result is ( ProductID NOT IN (3, 7) ).
        ''' </summary>
        Public Function GetRestriction() As String
            Dim ID As String = ""
            Dim Return_Value As String = ""
            Dim bUseIDs As Boolean = Not String.Equals(Me.m_IDColumn.Trim, "internalid", StringComparison.InvariantCultureIgnoreCase)
            Dim strIDCol As String

            strIDCol = Me.m_IDColumn

            ' The filter's name, when set and different, replaces the ID column name in the
            ' clause.
            If Me.m_Name <> "" AndAlso Me.m_Name <> Me.m_IDColumn Then
                strIDCol = Me.m_Name
            End If

            ' Hashtable order is unspecified, so the order of the listed values may vary.
            For Each V As Object In m_Data.Keys
                Dim Info As ColumnValue = CType(m_Data(V), ColumnValue)

                If Not Info.IsSelected Then
                    If ID <> "" Then
                        ID &= ", "
                    End If
                    If Not bUseIDs Then
                        If IsNumeric(Info.Caption) Then
                            ID &= CDec(Info.Caption)
                        Else
                            ID &= "'" & Replace(Info.Caption, "'", "''") & "'"
                        End If
                    Else
                        ID &= Info.ID
                    End If
                End If
            Next

            If ID = "" Then
                Return_Value = ""
            Else
                ' A configured restriction template gets the value list in place of the [{Values}]
                ' marker, matched without regard to case.
                If Me.m_FilterRestriction <> "" Then
                    Dim strRestriction As String = Replace(Me.m_FilterRestriction, "[{Values}]", ID, , , vbTextCompare)
                    Return_Value = "(" & strRestriction & ")"
                Else
                    ' A name like A\B means column A holds IDs of the table whose column B carries
                    ' the listed values, so the clause excludes the IDs a subquery finds in that
                    ' table.
                    Dim intPos As Integer = InStr(strIDCol, "\", CompareMethod.Text)
                    If intPos > 0 Then
                        Dim strNewIDCol As String = strIDCol.Substring(0, intPos - 1)
                        Dim strNewCaptionCol As String = strIDCol.Substring(intPos)
                        Dim strTable As String = Portal.CurrentInstance.ConfigurationInfo.GetTableByColumn(strNewCaptionCol)
                        Dim strIDColumn As String = Portal.CurrentInstance.ConfigurationInfo.GetTableInfo(strTable).IDColumn
                        Return_Value = "( " & strNewIDCol & " NOT IN (SELECT " & strIDColumn & " FROM " & strTable & " WHERE " & strNewCaptionCol & " IN (" & ID & ")) )"
                    Else
                        Return_Value = "( " & strIDCol & " NOT IN (" & ID & ") )"
                    End If

                End If
            End If

            Return Return_Value
        End Function

        ''' <summary>
        ''' Returns all values in hashtable order; an empty filter gives an empty array, since the
        ''' bound is -1.
        ''' </summary>
        Public Function GetValues() As ColumnValue()
            Dim c(m_Data.Count - 1) As ColumnValue

            m_Data.Values.CopyTo(c, 0)

            Return c
        End Function

        ''' <summary>
        ''' Returns only the values whose selected flag matches the argument, or an empty array when
        ''' none do.
        ''' </summary>
        Public Function GetValues(ByVal Selected As Boolean) As ColumnValue()
            Dim arr As New ArrayList
            Dim c As ColumnValue

            For Each ID As Object In m_Data.Keys
                c = CType(m_Data(ID), ColumnValue)
                If c.IsSelected = Selected Then arr.Add(c)
            Next

            Dim Info(arr.Count - 1) As ColumnValue
            arr.CopyTo(Info)

            Return Info
        End Function

        ''' <summary>
        ''' Updates the deselected-value counter only on a real change. When nothing changes, the
        ''' function returns the value as given, whose Changed is False, and callers write back
        ''' only when Changed is set.
        ''' </summary>
        Private Function SelectValue(ByVal Info As ColumnValue, ByVal Selected As Boolean) As ColumnValue
            If Selected Then
                If Not Info.IsSelected Then
                    m_FilteredValuesCount -= 1
                    Info.IsSelected = True
                    Info.Changed = True
                    Return Info
                End If
            Else
                If Info.IsSelected Then
                    m_FilteredValuesCount += 1
                    Info.IsSelected = False
                    Info.Changed = True
                    Return Info
                End If
            End If
            Return Info
        End Function

        ''' <summary>
        ''' Sets or inverts the selection of every value or, with OnlyEmptyValues, only of values
        ''' without a cube value. The first such call also loads the cube values and records for
        ''' each visited value whether it is present. Updates are gathered in Changes and written
        ''' after the loop, because assigning to a Hashtable while enumerating its keys breaks the
        ''' enumeration.
        ''' </summary>
        Private Sub SelectValues(ByVal Selected As Boolean, ByVal InvertSelection As Boolean, Optional ByVal OnlyEmptyValues As Boolean = False)
            Dim Changes As New Hashtable
            Dim dt As Table

            If OnlyEmptyValues AndAlso Not m_ValuesInitialized Then
                m_ValuesInitialized = True
                dt = GetValuesTable()
            End If

            ' aSelected is the target flag; in invert mode it is replaced per value by the
            ' opposite of its current flag.
            Dim aSelected As Boolean = Selected
            Dim Info As ColumnValue

            For Each ID As Object In m_Data.Keys
                Info = CType(m_Data(ID), ColumnValue)

                If Not OnlyEmptyValues OrElse Not Info.HasValue Then
                    If InvertSelection Then
                        aSelected = Not Info.IsSelected
                    End If

                    Info = SelectValue(Info, aSelected)

                    Dim ValueChanged As Boolean = False

                    If dt IsNot Nothing AndAlso dt.RowCount > 0 Then
                        Dim ValuePresent As Boolean = False
                        ' The value is looked up under the alias, else the name, when either
                        ' differs from the ID column; captions are matched for an internalid
                        ' column and IDs otherwise.
                        Dim columnName As String = Me.m_IDColumn

                        If Me.m_AliasName <> "" AndAlso Me.m_AliasName <> Me.m_IDColumn Then
                            columnName = Me.m_AliasName
                        ElseIf Me.m_Name <> Me.m_IDColumn Then
                            columnName = Me.m_Name
                        End If

                        If String.Equals(Me.m_IDColumn.Trim, "internalid", StringComparison.InvariantCultureIgnoreCase) Then
                            If dt.Columns(columnName) Then
                                ValuePresent = dt.GetRowIndex(Info.Caption, columnName) <> -1
                            End If
                        ElseIf dt.Columns(columnName) Then
                            ValuePresent = dt.GetRowIndex(Info.ID, columnName) <> -1
                        End If

                        If Info.HasValue <> ValuePresent Then
                            Info.HasValue = ValuePresent
                            ValueChanged = True
                        End If
                    End If

                    ' Only changed entries are collected, and Changed is cleared first so stored
                    ' values never carry it.
                    If Info.Changed OrElse ValueChanged Then
                        Info.Changed = False
                        Changes.Add(ID, Info)
                    End If
                End If
            Next

            For Each ID As Object In Changes.Keys
                m_Data(ID) = Changes(ID)
            Next
        End Sub

        ''' <summary>
        ''' Selects or deselects every value.
        ''' </summary>
        Public Sub SelectValues(ByVal Selected As Boolean)
            SelectValues(Selected, False)
        End Sub

        ''' <summary>
        ''' Unknown IDs are ignored.
        ''' </summary>
        Public Sub SelectValue(ByVal ID As Long, ByVal Selected As Boolean)
            If m_Data.ContainsKey(ID) Then
                Dim Info As ColumnValue = SelectValue(CType(m_Data(ID), ColumnValue), Selected)

                If Info.Changed Then
                    Info.Changed = False
                    m_Data(ID) = Info
                End If
            End If
        End Sub

        ''' <summary>
        ''' Flips each value's selected flag.
        ''' </summary>
        Public Sub InvertSelection()
            SelectValues(False, True)
        End Sub

        Public Function IsFiltered() As Boolean
            Return m_FilteredValuesCount > 0
        End Function
    End Class
End Namespace
