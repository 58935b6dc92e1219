' Builds and edits the grid's column headers and writes its layout to a binary stream. New columns
' get a header whose data type, alignment, width and picture or translation behaviour are derived
' from the column name and its source table. Removing a column also drops the conditional rules
' bound to it, but only after the user confirms. The refresh helpers push header, rule and
' field-list state into the edit dialog's properties and controls, which they look up by name on
' the edit item's host. After headers are loaded, stored GUIDs are resolved into header references
' through m_HeaderGUIDs. The layout is written as a fixed sequence of BinaryWriter values whose
' order is the stream format.
#Region " Imports "

Imports System.ComponentModel
Imports OblaTec.BW2Browser.Forms
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Tools
Imports OblaTec.BW2Browser.Controls.Grid
Imports System.Data.Common
Imports OblaTec.BW2Global
Imports OblaTec.BW2Browser.Interfaces
Imports OblaTec.BW2Browser.Objects
Imports Nortavex.ContainerFactory

#End Region

Namespace Controls

#Region " TreeGrid "

    Partial Public Class TreeGrid
        Inherits Control

#Region " Properties "

#End Region '/ Properties

#Region " Methods "

#Region " Layout fields "
        ''' <summary>
        ''' Creates a header for column Name, adds it to the pool or visible collection and returns
        ''' it. On any exception it shows a balloon (the raw message for solution developers, a
        ''' captioned text otherwise), logs the error and returns Nothing, so callers must handle
        ''' Nothing.
        ''' </summary>
        Private Function AddField(ByVal Name As String, Optional ByVal Visible As Boolean = True) As TGHeaders.TGHeader
            Try
                Dim Header As TGHeaders
                ' Hidden columns, every column in OLAP style and internal columns go to the pool
                ' headers; only the remaining columns become visible column headers.
                If Visible = False OrElse m_Style = StyleTypes.OLAP OrElse IsInternalColumn(Name) Then
                    Header = Me.m_PoolHeaders
                Else
                    Header = Me.m_ColumnHeaders
                End If
                Dim fd As New TGHeaders.TGHeader(Header)
                fd.FieldName = Name
                ' The data type is resolved in this order: the hierarchical code column is a
                ' string; the has-children and item-locked columns and internal columns are
                ' boolean; anything else takes its type from the source table.
                If Name = Me.m_HierarchicalBW2CodeColumn Then
                    fd.m_DataType = DataTypeEnum.tString
                ElseIf Name = Me.m_HierarchicalBW2HasChildrenColumn OrElse Name = m_ItemLockedColumnName Then
                    fd.m_DataType = DataTypeEnum.tBoolean
                ElseIf IsInternalColumn(Name) Then
                    fd.m_DataType = DataTypeEnum.tBoolean
                ElseIf Me.m_SQL.Trim() = "" OrElse m_Table.IsExtractedStreamTable Then
                    fd.m_DataType = m_Table.Columns.Column(Name).DataType
                Else
                    fd.m_DataType = m_AvailableFieldsTable.Columns.Column(Name).DataType
                End If

                ' ExtendedTypes marks picture columns recognised by their name suffix; they get
                ' minimum width and centred alignment and skip all the type-based rules in the
                ' Else branch.
                Dim ExtendedTypes As Boolean = False
                'Special : fix selectable pictures
                If fd.FieldName.EndsWith("priority_dimension_id", StringComparison.InvariantCultureIgnoreCase) Then
                    ExtendedTypes = True
                    fd.m_PictureKey = "table_columnheader_priority"
                    fd.m_TranslateFormat = "[{Dimension_Picturename}]"
                    fd.m_PictureBehaviour = PictureBehaviour.Translate
                    fd.Translation = Name
                ElseIf fd.FieldName.EndsWith("flag_dimension_id", StringComparison.InvariantCultureIgnoreCase) Then
                    ExtendedTypes = True
                    fd.m_PictureKey = "table_columnheader_flag"
                    fd.m_TranslateFormat = "[{Dimension_Picturename}]"
                    fd.m_PictureBehaviour = PictureBehaviour.Translate
                    fd.Translation = Name
                ElseIf fd.FieldName.EndsWith("attachmentcount", StringComparison.InvariantCultureIgnoreCase) Then
                    ExtendedTypes = True
                    fd.m_PictureKey = "table_columnheader_attachment"
                    fd.m_PictureBehaviour = PictureBehaviour.TrueFalse
                    fd.m_TranslationPrefix = "attachment_"
                ElseIf fd.FieldName.EndsWith("boid", StringComparison.InvariantCultureIgnoreCase) Then
                    ExtendedTypes = True
                    fd.m_PictureKey = "table_columnheader_objecttype"
                    fd.m_TranslateFormat = "Short"
                    fd.m_PictureBehaviour = PictureBehaviour.Translate
                    fd.Translation = Name
                ElseIf fd.FieldName.EndsWith("icon_dimension_id", StringComparison.InvariantCultureIgnoreCase) Then
                    ExtendedTypes = True
                    fd.m_PictureKey = "table_columnheader_objecttype"
                    fd.m_TranslateFormat = "PictureName"
                    fd.m_PictureBehaviour = PictureBehaviour.Translate
                    fd.Translation = Name
                ElseIf fd.FieldName.EndsWith("private_dimension_id", StringComparison.InvariantCultureIgnoreCase) Then
                    ExtendedTypes = True
                    fd.m_PictureKey = "table_columnheader_private"
                    fd.m_TranslateFormat = "PictureName"
                    fd.m_PictureBehaviour = PictureBehaviour.Translate
                    fd.Translation = Name
                ElseIf fd.FieldName.EndsWith("reminderimage", StringComparison.InvariantCultureIgnoreCase) Then
                    ExtendedTypes = True
                    fd.m_PictureKey = "reminder_header"
                    fd.m_PictureBehaviour = PictureBehaviour.Translate
                End If
                If ExtendedTypes Then
                    fd.SetWidth(TGHeaders.TGHeader.m_DefaultMinimumWidth)
                    fd.m_Alignment = TextAlignment.Center
                Else
                    ' Boolean columns that matched no picture suffix are drawn as centred
                    ' true/false pictures.
                    If fd.m_DataType = DataTypeEnum.tBoolean Then
                        fd.m_Alignment = TextAlignment.Center
                        fd.m_PictureBehaviour = PictureBehaviour.TrueFalse
                    End If
                    ' Names ending in "_id" and ID lists are translated with the "Medium" format,
                    ' which also keeps them out of the right-alignment rule below. For example, a
                    ' tLong column "customer_id" gets Translation "customer_id" and stays
                    ' left-aligned.
                    If Name.EndsWith("_id", StringComparison.InvariantCultureIgnoreCase) Then
                        fd.Translation = Name
                        fd.m_TranslateFormat = "Medium"
                    End If
                    If Name.EndsWith("_boid", StringComparison.InvariantCultureIgnoreCase) Then
                        fd.Translation = Name
                        fd.m_TranslateFormat = "Medium"
                    End If
                    If IsIDList(Name) Then
                        fd.Translation = Name
                        fd.m_TranslateFormat = "Medium"
                    End If
                    ' Only untranslated numeric columns are right-aligned.
                    If fd.Translation = "" Then
                        Select Case fd.m_DataType
                            Case DataTypeEnum.tInteger, DataTypeEnum.tLong, _
                                 DataTypeEnum.tDouble, DataTypeEnum.tDouble, DataTypeEnum.tDecimal, DataTypeEnum.tDecimal
                                fd.m_Alignment = TextAlignment.Right
                        End Select
                    End If
                    ' Any picture behaviour, including the true/false pictures set for booleans
                    ' above, gets the minimum width; all other columns get the default width.
                    If fd.m_PictureBehaviour <> PictureBehaviour.None Then
                        fd.SetWidth(TGHeaders.TGHeader.m_DefaultMinimumWidth)
                    Else
                        fd.SetWidth(TGHeaders.TGHeader.m_DefaultWidth)
                    End If
                End If


                ' The header is added only once fully configured, so an exception earlier in the
                ' method leaves the collection unchanged.
                Header.Add(fd)
                Return fd
            Catch ex As Exception
                If IsUserSolutionDeveloper Then
                    BalloonBox(ex.Message, m_txtTitleBW2Notification, "msgbox2", Nothing, Nothing)
                Else
                    Dim msg As String = GetCaptionByKey("BW2CouldNotAddField")
                    BalloonBox(msg, m_txtTitleBW2Notification, "msgbox2", Nothing, Nothing)
                End If
                m_Portal.Trace.Log(ex, Me)
            End Try
            Return Nothing
        End Function
        ''' <summary>
        ''' Returns False when the user declines to remove the bound rules, leaving rules and header
        ''' untouched; otherwise removes the header and returns True.
        ''' </summary>
        Private Function RemoveField(ByVal Header As TGHeaders.TGHeader) As Boolean
            'Remove rules
            If Not m_Rules Is Nothing AndAlso m_Rules.Count > 0 Then
                ' Matches are collected first and removed after the loop, so m_Rules is not
                ' modified while it is being indexed.
                Dim RemoveList As New ArrayList
                For Index As Integer = 0 To m_Rules.Count - 1
                    With m_Rules(Index)
                        If Not .Header(True) Is Nothing Then
                            With .Header(True)
                                If .m_TranslatedName = "" Then
                                    If .FieldName = Header.FieldName Then
                                        RemoveList.Add(m_Rules(Index))
                                    End If
                                Else
                                    If .m_TranslatedName = Header.m_TranslatedName Then
                                        RemoveList.Add(m_Rules(Index))
                                    End If
                                End If
                            End With
                        End If
                    End With
                Next
                If RemoveList.Count > 0 Then
                    ' One question covers all matched rules; answering No cancels the whole
                    ' removal.
                    Dim Ifa As IInteractive = GetItem(Of IInteractive)(Nothing)
                    Ifa.Init(Me.Container.Host.BusinessItem)
                    Dim ai As New AskInformationInfo(Of YesNoResult)
                    ai.Message = "GridRemoveColumnRulesExist"
                    ai.IsExclamation = True
                    Dim Result As YesNoResult = Ifa.Ask(ai)
                    If Result = YesNoResult.No Then
                        Return False
                    End If
                    For Index As Integer = 0 To RemoveList.Count - 1
                        m_Rules.Remove(CType(RemoveList(Index), TGRules.TGRule))
                    Next
                End If
            End If

            ' Headers belonging to the visible-columns view are removed from m_ColumnHeaders; any
            ' other header is removed from its owning collection.
            If CType(Header.m_Headers, TGHeaders) Is m_VisibleColumnsHeaders Then
                'Remove header
                m_ColumnHeaders.Remove(Header)
            Else : Header.m_Headers.Remove(Header)
            End If
            Return True
        End Function
        ''' <summary>
        ''' Clears the edited header, filter control and rule in the edit panel, hides balloons and
        ''' reloads the data. The Finally block refills the header, added-field and rule lists even
        ''' when RefreshData throws; the exception still propagates.
        ''' </summary>
        Private Sub RefreshProperties(ByVal EditItem As BusinessItem)
            If Not EditItem Is Nothing Then
                SetFormatHeader(Nothing, EditItem)
                SetFormatFilterControl(Nothing, EditItem, True)
                SetFormatRule(Nothing, EditItem, True)
                HideBalloons(Nothing)
                Try
                    'Refresh Grid / Rules Preview
                    RefreshData()
                Finally
                    Dim Items As ListItems = GetUsedFieldsListItems()
                    CType(EditItem.Host("ListHeaders"), List).Value = Items
                    ' The added-fields list gets its own clone switched to multi-select, while the
                    ' headers list keeps the original items.
                    Items = CType(Items.Clone(), ListItems)
                    Items.Type = ListItems.ListItemsType.MultiSelect
                    CType(EditItem.Host("ListAddedFields"), List).Value = Items
                    CType(EditItem.Host("ListRules"), List).Value = GetRulesListItems(Nothing)
                End Try
            End If
        End Sub
        ''' <summary>
        ''' When not-used fields are shown, the available list is rebuilt from
        ''' GetFieldsListItems(True); otherwise the existing items stay and only their selection is
        ''' cleared. The select-all button caption is then updated for this list.
        ''' </summary>
        Private Sub RefreshAvailableList(ByVal EditItem As BusinessItem)
            Dim ListFields As List = CType(EditItem.Host("ListFields"), List)
            If m_ShowNotUsedAvailableFields Then
                'Show fields not used
                ListFields.Value = GetFieldsListItems(True)
                With CType(ListFields.Value, ListItems)
                    .IsAtLeastOneSelected()
                End With
            Else : With CType(ListFields.Value, ListItems)
                    .ClearSelection()
                    .IsAtLeastOneSelected()
                End With
            End If
            ListFields.Refresh()
            RefreshSelectionButton(EditItem, True)
        End Sub
        ''' <summary>
        ''' The button caption becomes "ClearSelection" when every item in the relevant list is
        ''' selected and "SelectAll" otherwise. True targets the available-fields list and its
        ''' button; False targets the added-fields list and its button.
        ''' </summary>
        Private Sub RefreshSelectionButton(ByVal EditItem As BusinessItem, ByVal RefreshAvailableList As Boolean)
            'Select All button
            Dim bc As String = "SelectAll"
            If RefreshAvailableList AndAlso CType(CType(EditItem.Host("ListFields"), List).Value, ListItems).AreAllSelected() Then
                bc = "ClearSelection"
            ElseIf Not RefreshAvailableList AndAlso CType(CType(EditItem.Host("ListAddedFields"), List).Value, ListItems).AreAllSelected() Then
                bc = "ClearSelection"
            End If


            If RefreshAvailableList Then
                CType(EditItem.Host("ButtonAvailableFieldsSelectAll"), Button).CaptionKey = bc
            Else
                CType(EditItem.Host("ButtonUsedFieldsSelectAll"), Button).CaptionKey = bc
            End If

            Return

        End Sub
        ''' <summary>
        ''' Mirrors the calculation flags of header h into EditItem's properties and enables the
        ''' matching inputs; Nothing clears and disables them all. Max, Min and Empty are guarded by
        ''' Exists and ContainsKey, while Sum, Average and Count are accessed directly and must
        ''' exist on the edit item.
        ''' </summary>
        Private Sub SetFormatHeaderCalculate(ByVal h As TGHeaders.TGHeader, ByVal EditItem As BusinessItem)
            With EditItem
                If h Is Nothing Then
                    .Properties("GroupCalculateSum").Value = Nothing
                    .Host("InputGroupCalculateSum").Enabled = False
                    .Properties("GroupCalculateAverage").Value = Nothing
                    .Host("InputGroupCalculateAverage").Enabled = False
                    .Properties("GroupCalculateCount").Value = Nothing
                    .Host("InputGroupCalculateCount").Enabled = False
                    If .Properties.Exists("GroupCalculateMax") Then
                        .Properties("GroupCalculateMax").Value = Nothing
                    End If
                    If .Host.ControlNames.ContainsKey("InputGroupCalculateMax") Then
                        .Host("InputGroupCalculateMax").Enabled = False
                    End If
                    If .Properties.Exists("GroupCalculateMin") Then
                        .Properties("GroupCalculateMin").Value = Nothing
                    End If
                    If .Host.ControlNames.ContainsKey("InputGroupCalculateMin") Then
                        .Host("InputGroupCalculateMin").Enabled = False
                    End If
                    If .Properties.Exists("GroupCalculateEmpty") Then .Properties("GroupCalculateEmpty").Value = Nothing
                    If .Host.ControlNames.ContainsKey("InputGroupCalculateEmpty") Then .Host("InputGroupCalculateEmpty").Enabled = False
                Else
                    .Properties("GroupCalculateCount").Value = h.m_CalculateCount
                    .Host("InputGroupCalculateCount").Enabled = True
                    ' The empty-count option is offered only in hierarchical style; other styles
                    ' clear and disable it.
                    If m_Style = StyleTypes.Hierarchical Then
                        If .Properties.Exists("GroupCalculateEmpty") Then
                            .Properties("GroupCalculateEmpty").Value = h.m_CalculateEmpty
                        End If
                        If .Host.ControlNames.ContainsKey("InputGroupCalculateEmpty") Then
                            .Host("InputGroupCalculateEmpty").Enabled = True
                        End If
                    Else
                        If .Properties.Exists("GroupCalculateEmpty") Then
                            .Properties("GroupCalculateEmpty").Value = Nothing
                        End If
                        If .Host.ControlNames.ContainsKey("InputGroupCalculateEmpty") Then
                            .Host("InputGroupCalculateEmpty").Enabled = False
                        End If
                    End If

                    ' A field counts as translated only when both Translation and format are set.
                    ' For example, a header with Translation "customer_id" and format "Medium" has
                    ' Sum, Average, Max and Min cleared and disabled, while Count stays enabled.
                    Dim IsTranslatedField As Boolean = (h.Translation <> "" AndAlso h.m_TranslateFormat <> "")
                    If Me.IsCountMeasure(h) OrElse IsTranslatedField Then
                        .Properties("GroupCalculateSum").Value = Nothing
                        .Host("InputGroupCalculateSum").Enabled = False
                        .Properties("GroupCalculateAverage").Value = Nothing
                        .Host("InputGroupCalculateAverage").Enabled = False
                    Else
                        .Properties("GroupCalculateSum").Value = h.m_CalculateSum
                        .Host("InputGroupCalculateSum").Enabled = True
                        .Properties("GroupCalculateAverage").Value = h.m_CalculateAverage
                        .Host("InputGroupCalculateAverage").Enabled = True
                    End If
                    If IsMaxMinMeasure(h) AndAlso IsTranslatedField = False Then
                        If .Properties.Exists("GroupCalculateMax") Then
                            .Properties("GroupCalculateMax").Value = h.m_CalculateMax
                        End If
                        If .Host.ControlNames.ContainsKey("InputGroupCalculateMax") Then
                            .Host("InputGroupCalculateMax").Enabled = True
                        End If
                        If .Properties.Exists("GroupCalculateMin") Then
                            .Properties("GroupCalculateMin").Value = h.m_CalculateMin
                        End If
                        If .Host.ControlNames.ContainsKey("InputGroupCalculateMin") Then
                            .Host("InputGroupCalculateMin").Enabled = True
                        End If
                    Else
                        If .Properties.Exists("GroupCalculateMax") Then
                            .Properties("GroupCalculateMax").Value = Nothing
                        End If
                        If .Host.ControlNames.ContainsKey("InputGroupCalculateMax") Then
                            .Host("InputGroupCalculateMax").Enabled = False
                        End If
                        If .Properties.Exists("GroupCalculateMin") Then
                            .Properties("GroupCalculateMin").Value = Nothing
                        End If
                        If .Host.ControlNames.ContainsKey("InputGroupCalculateMin") Then
                            .Host("InputGroupCalculateMin").Enabled = False
                        End If
                    End If
                End If
            End With
        End Sub
        ''' <summary>
        ''' Byte-array columns, integer or long columns ending in "_ID" or "_BOID" (any case) and
        ''' string ID-list columns are translatable. A tString column "order_ID" is translatable
        ''' only if IsIDList accepts it.
        ''' </summary>
        Private Function IsTranslateableField(ByVal h As TGHeaders.TGHeader) As Boolean
            If h.m_DataType = DataTypeEnum.tByteArray Then
                Return True
            ElseIf h.FieldName.EndsWith("_ID", StringComparison.InvariantCultureIgnoreCase) OrElse _
            h.FieldName.EndsWith("_BOID", StringComparison.InvariantCultureIgnoreCase) Then
                If h.m_DataType = DataTypeEnum.tLong OrElse h.m_DataType = DataTypeEnum.tInteger Then Return True
            End If
            If IsIDList(h.FieldName) Then
                If h.m_DataType = DataTypeEnum.tString Then Return True
            End If
            Return False
        End Function
        ''' <summary>
        ''' The first entry has an empty key and caption so that no format can be chosen. Types not
        ''' listed, such as strings, get only that entry, and numeric columns gain date-part formats
        ''' in OLAP style.
        ''' </summary>
        Private Function GetDataTypeFormatListItems(ByVal h As TGHeaders.TGHeader) As ListItems
            Dim o As New ListItems(False)
            o.Add("", "")
            Select Case h.m_DataType
                Case DataTypeEnum.tBoolean
                    o.Add("True/False", "True/False")
                    o.Add("Yes/No", "Yes/No")
                    o.Add("On/Off", "On/Off")
                Case DataTypeEnum.tDate
                    o.Add("ddd dd.MM.yyyy", "ddd dd.MM.yyyy")
                    o.Add("ddd dd.MM.yyyy HH:mm", "ddd dd.MM.yyyy HH:mm")
                    o.Add("Short Date", "Short Date")
                    o.Add("Medium Date", "Medium Date")
                    o.Add("Long Date", "Long Date")
                    o.Add("General Date", "General Date")
                    o.Add(m_ShortTimeFormat, m_ShortTimeFormat)
                    o.Add("Medium Time", "Medium Time")
                    o.Add("Long Time", "Long Time")
                    o.Add(m_OptionalTime, m_OptionalTime)
                Case DataTypeEnum.tInteger, DataTypeEnum.tLong, _
                DataTypeEnum.tDouble, DataTypeEnum.tDouble, DataTypeEnum.tDecimal, DataTypeEnum.tDecimal
                    o.Add("#,##0.##", "#,##0.##")
                    o.Add("#,##0.00", "#,##0.00")
                    o.Add("General Number", "General Number")
                    o.Add("Currency", "Currency")
                    o.Add("Fixed", "Fixed")
                    o.Add("Standard", "Standard")
                    o.Add("Percent", "Percent")
                    o.Add("Scientific", "Scientific")
                    If m_Style = StyleTypes.OLAP Then
                        o.Add("Month", "Month")
                        o.Add("Week #0", "Week #0")
                        o.Add("Weekday #0", "Weekday #0")
                        o.Add("#0 Quarter", "#0 Quarter")
                    End If
            End Select
            Return o
        End Function
        ''' <summary>
        ''' Lists the four standard formats, then one "[{value}]" entry for each non-empty cached
        ''' property value of Translation, skipping values already present as a caption or key. A
        ''' value "Dimension_Picturename" yields "[{Dimension_Picturename}]", the same format
        ''' AddField assigns to priority and flag columns.
        ''' </summary>
        Private Function GetTranslationFormatListItems(ByVal Translation As String) As ListItems
            'Standard translation formats
            Dim o As New ListItems(False)
            o.Add("Short", "Short")
            o.Add("Medium", "Medium")
            o.Add("Long", "Long")
            o.Add("PictureName", "PictureName")
            'Dimension related translation formats
            Dim dd As SortedList = GetCachedProperties(Translation)
            For i As Integer = 0 To dd.Count - 1
                Dim Value As String = CType(dd.GetByIndex(i), String)
                If Value <> "" Then
                    If Not o.CaptionExists("[{" & Value & "}]") AndAlso _
                    Not o.KeyExists("[{" & Value & "}]") Then
                        o.Add("[{" & Value & "}]", "[{" & Value & "}]")
                    End If
                End If
            Next
            Return o
        End Function
        ''' <summary>
        ''' Lightest refresh for the edited header: it only repaints, and only when that header is
        ''' visible or fetched.
        ''' </summary>
        Private Sub EditColumnRefreshLayout()
            If Not m_FormatHeader Is Nothing Then
                If m_FormatHeader.IsVisible OrElse m_FormatHeader.IsGetData Then
                    InvalidateDisplay()
                End If
            End If
        End Sub
        ''' <summary>
        ''' Heaviest refresh: it recomputes field indices before rebuilding nodes, re-laying out and
        ''' repainting.
        ''' </summary>
        Private Sub EditColumnRefreshData()
            If Not m_FormatHeader Is Nothing Then
                If m_FormatHeader.IsVisible OrElse m_FormatHeader.IsGetData Then
                    SetFieldIndices(True)
                    SetNodes(True)
                    OnResize(Me.Position, Me.Size)
                    InvalidateDisplay()
                End If
            End If
        End Sub
        ''' <summary>
        ''' Rebuilds nodes and re-lays out without recomputing field indices.
        ''' </summary>
        Private Sub EditColumnRefreshNodes()
            If Not m_FormatHeader Is Nothing Then
                If m_FormatHeader.IsVisible OrElse m_FormatHeader.IsGetData Then
                    SetNodes(True)
                    OnResize(Me.Position, Me.Size)
                    InvalidateDisplay()
                End If
            End If
        End Sub
#End Region

#Region " Toolbar Dimension "
        ''' <summary>
        ''' Only for the one pattern GUID checked here does the default business object come from
        ''' the container's browse info, treated as a restriction. The cast requires the container's
        ''' BusinessItem to be a BrowseLayoutItem for that pattern.
        ''' </summary>
        Private Sub SetTBDimensionProps()
            If Container.PatternGUID = "dfbe37b0-393d-432a-a6b8-857fb6f9a139" Then
                Me.DefaultBusinessObjectGUID = CType(Container.BusinessItem, BrowseLayoutItem).BrowseInfo.GUID
                m_DefaultAsRestriction = True
            End If
        End Sub
#End Region


        ''' <summary>
        ''' Resolves each header's stored prefix-icon GUID to a header object. Null, empty and
        ''' unknown GUIDs leave the reference unchanged, so this must run after m_HeaderGUIDs is
        ''' filled.
        ''' </summary>
        Private Sub AddPrefixIconColumn(ByVal Headers As TGHeaders)
            For i As Integer = 0 To Headers.Count - 1
                Dim s As String = If(Headers(i).m_PrefixIconColumnGUID, "")
                If s <> "" AndAlso m_HeaderGUIDs.ContainsKey(s) Then
                    Dim Header As TGHeaders.TGHeader = CType(m_HeaderGUIDs(s), TGHeaders.TGHeader)
                    Headers(i).PrefixIconColumn = CType(Header, TGHeaders.TGHeader)
                End If
            Next
        End Sub

        ''' <summary>
        ''' Same resolution as for prefix icons, applied to postfix-column GUIDs.
        ''' </summary>
        Private Sub AddPostfixColumn(ByVal Headers As TGHeaders)
            For i As Integer = 0 To Headers.Count - 1
                Dim s As String = If(Headers(i).m_PostfixColumnGUID, "")
                If s <> "" AndAlso m_HeaderGUIDs.ContainsKey(s) Then
                    Dim Header As TGHeaders.TGHeader = CType(m_HeaderGUIDs(s), TGHeaders.TGHeader)
                    Headers(i).PostfixColumn = CType(Header, TGHeaders.TGHeader)
                End If
            Next
        End Sub

        ''' <summary>
        ''' Resolves each rule's apply-column GUID; a null GUID becomes "" and is looked up like any
        ''' other key.
        ''' </summary>
        Private Sub AddApplyColumn()
            For i As Integer = 0 To m_Rules.Count - 1
                Dim s As String = If(m_Rules.Item(i).m_ApplyColumnGUID, "")
                If m_HeaderGUIDs.ContainsKey(s) Then
                    Dim Header As TGHeaders.TGHeader = CType(m_HeaderGUIDs(s), TGHeaders.TGHeader)
                    m_Rules.Item(i).ApplyColumn = CType(Header, TGHeaders.TGHeader)
                End If
            Next i
        End Sub

#Region " Control "


#End Region

#Region " ILayout "
        ''' <summary>
        ''' Writes the layout in a fixed order in which each value's position is part of the format,
        ''' so adding, removing or reordering writes shifts what a reader finds in every later slot.
        ''' The integer written first precedes the older layout block.
        ''' </summary>
        Protected Overrides Sub OnGetLayoutStream(ByRef Writer As System.IO.BinaryWriter)
            Writer.Write(87)
            GetOldLayoutStream(Writer)

            'hack to store translation prefix in old layout version
            WriteTranslationPrefix(Me.m_PoolHeaders, Writer)
            WriteTranslationPrefix(Me.m_RowGCHeaders, Writer)
            If Me.m_Style = StyleTypes.OLAP Then
                WriteTranslationPrefix(Me.m_ColGCHeaders, Writer)
                WriteTranslationPrefix(Me.m_MeasuresHeaders, Writer)
            Else : WriteTranslationPrefix(Me.m_ColumnHeaders, Writer)
            End If
            '/hack

            Writer.Write(Me.m_HierarchicalParentColumn)
            Writer.Write(Me.m_MarkItemAsRead)
            Writer.Write(Me.m_SaveUserSettings)
            ' A constant False keeps this slot occupied so later values stay in place.
            Writer.Write(False)
            Writer.Write(Me.m_HierarchicalLocalOrderColumn)
            Writer.Write(Me.m_HierarchicalParentPathColumn)

            ''New (Advanced) settings
            Writer.Write(CInt(ColorTranslator.ToWin32(m_OLAPColsColorOuter)))
            Writer.Write(CInt(ColorTranslator.ToWin32(m_OLAPColsColorInner)))
            Writer.Write(CInt(ColorTranslator.ToWin32(m_OLAPRowsColorOuter)))
            Writer.Write(CInt(ColorTranslator.ToWin32(m_OLAPRowsColorInner)))
            Writer.Write(m_OLAPMixingRatio)

            ' The False after this keeps another fixed slot.
            Writer.Write(m_AskForDeletion)
            Writer.Write(False)
            SaveLayoutHeader()
            ' The computed columns are written as a count followed by each name, so a reader knows
            ' how many strings to read.
            Writer.Write(m_ComputedColumns.Count)
            For Each item As String In m_ComputedColumns
                Writer.Write(item)
            Next
            Writer.Write(Me.m_ShowItemLocked)

            'Previously hierarchical drag source column name
            Writer.Write("")

            ' The filter-bar visibility written here also decides whether a filter ID is stored
            ' further down.
            Writer.Write(m_TB_FilterBar.Visible)
            Writer.Write(Me.TopCount)

            ' Nullable strings are written as "" because BinaryWriter.Write(String) throws on
            ' Nothing.
            Writer.Write(If(m_SelectedNewItemGUID, ""))
            Writer.Write(If(m_HierarchicalRowSelectableColumn, ""))
            m_HiddenHeaders.WriteToStream(Writer)

            ' The clip setting is stored as a single byte.
            Writer.Write(CByte(m_ClipMeasureToColumn))
            Writer.Write(m_UseParentReadOnlyStateByLayout)

            Writer.Write(If(m_FilterKey, ""))
            Writer.Write(If(m_AdvancedFilterKey, ""))

            'store filterbarid
            Dim FilterBarID As String = ""
            'Filter bar visible then filledin during show
            If m_TB_FilterBar.Visible = False Then
                ' Only when the filter bar is hidden is the first selected filter's item GUID
                ' stored; otherwise an empty string is written.
                Dim Filters As List(Of SimpleSQLFilter) = m_TB_FilterBar.SelectedFilters
                'Save the first filter only
                If Not Filters Is Nothing AndAlso Filters.Count > 0 Then
                    FilterBarID = m_Portal.GetItemGUIDbyID(Filters(0).FilterID)
                End If
            End If
            Writer.Write(If(FilterBarID, ""))
            'Ribbon
            Writer.Write(If(m_RibbonMenuKeys, ""))


            ' Stored user settings are removed after the layout is written unless
            ' m_IgnoreResetUsersettings is set.
            If Me.m_IgnoreResetUsersettings = False Then
                UserSettings.RemoveSettings()
            End If
        End Sub
        ''' <summary>
        ''' Writes one prefix string per header not handled by code, with "" for a missing prefix.
        ''' </summary>
        Private Sub WriteTranslationPrefix(ByVal h As TGHeaders, ByVal bw As System.IO.BinaryWriter)
            For i As Integer = 0 To h.Count - 1
                If h(i).IsHandledByCode = False Then
                    bw.Write(If(h(i).m_TranslationPrefix, ""))
                End If
            Next
        End Sub
        ''' <summary>
        ''' Appends non-empty text plus CRLF without checking for duplicates.
        ''' </summary>
        Private Sub WriteSearchTextToText(ByVal Buf As Text.StringBuilder, ByVal Name As String)
            If Name <> "" Then
                Buf.Append(Name)
                Buf.Append(vbCrLf)
            End If
        End Sub
        ''' <summary>
        ''' Cols acts as a seen-set, so each non-empty name is appended only the first time; the
        ''' same field name passed twice produces one line.
        ''' </summary>
        Private Sub WriteSearchTextToColumn(ByVal Buf As Text.StringBuilder, ByVal ColName As String, ByVal Cols As Hashtable)
            If ColName <> "" AndAlso Not Cols.ContainsKey(ColName) Then
                Cols.Add(ColName, ColName)
                Buf.Append(ColName)
                Buf.Append(vbCrLf)
            End If
        End Sub
        ''' <summary>
        ''' Field names, translation prefixes and prefix or postfix field names share Cols, so a
        ''' name appears once across all of them. Formats and translations are deduplicated in their
        ''' own tables, and full translate statements are always appended.
        ''' </summary>
        Private Sub WriteSearchTextToHeader(ByVal Buf As Text.StringBuilder, _
        ByVal Headers As TGHeaders, ByVal Cols As Hashtable, _
        ByVal Formats As Hashtable, ByVal Trans As Hashtable)
            For i As Integer = 0 To Headers.Count - 1
                Dim h As TGHeaders.TGHeader = Headers(i)
                WriteSearchTextToColumn(Buf, h.FieldName, Cols)
                WriteSearchTextToColumn(Buf, h.m_TranslateFormat, Formats)
                WriteSearchTextToColumn(Buf, h.Translation, Trans)
                WriteSearchTextToColumn(Buf, h.m_TranslationPrefix, Cols)
                WriteSearchTextToText(Buf, h.m_FullTranslateStatement)
                If h.PrefixIconColumn IsNot Nothing Then
                    WriteSearchTextToColumn(Buf, h.PrefixIconColumn.FieldName, Cols)
                End If
                If h.PostfixColumn IsNot Nothing Then
                    WriteSearchTextToColumn(Buf, h.PostfixColumn.FieldName, Cols)
                End If
            Next
        End Sub
#End Region

#End Region '/ Methods

#Region " Properties "

#Region " Filterings / Parent Child "


#End Region '/ Filterings / Parent Child

#Region " Repetition "
#End Region '/ Repetition


#End Region '/ Properties


#Region " OLAP "
#End Region '/ OLAP

    End Class

#End Region '/ TreeGrid 

End Namespace
