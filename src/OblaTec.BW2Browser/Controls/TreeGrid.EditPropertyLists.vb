' Builds the lists and handles the button and row events of the grid's edit-property page, and
' gives the page's views of available fields, used fields, typed columns, filters and rules.
' Clicks on the add and remove buttons change the grid's headers through AddField and RemoveField,
' then rebuild the page lists with RefreshProperties and RefreshAvailableList. Row selections
' route the selected key object to the matching SetFormat method. GetFieldsListItems gets the
' query's column layout, removes fields already used and stores the result in
' m_AvailableFieldsTable. GetUsedFieldsListItems gathers the header collections through
' AddHeadersToList and GetHeaderDescription, whose list keys are the TGHeader objects that the
' remove and select handlers cast back. m_AddingColumns is set only while the add loops run.
#If Not TG_ENGINE Then
Imports System.Drawing.Drawing2D
Imports System.Collections.Generic
Imports System.ComponentModel
Imports System.Linq

Imports OblaTec.BW2Browser.Controls.Grid
Imports OblaTec.BW2Browser.Forms
Imports OblaTec.BW2Browser.Controls.Design
Imports OblaTec.BW2Browser.Controls.Design.Rules
Imports OblaTec.BW2Browser.Controls.Grid.Filters
Imports OblaTec.BW2Browser.Controls.Grid.TGRules
Imports OblaTec.BW2Browser.Infos
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Tools
Imports OblaTec.BW2Browser.InternalData
Imports OblaTec.BW2Browser.OLAP
Imports OblaTec.BW2Browser.Printing
Imports System.ComponentModel.Design


Namespace Controls

    Partial Public Class TreeGrid
        Inherits Control
        Implements IScrollable
        Implements IFilterable
        Implements IUpdatableGridInfo

#Region "Edit"
        ''' <summary>
        ''' Dispatches first on the event name ("Click" or "RowSelect") and then on the sender
        ''' control's name. Each list handler fetches the hosted control by name, casts it to
        ''' Tools.List and treats its Value as the ListItems to read or change, so a renamed control
        ''' or a different value type fails at the cast.
        ''' </summary>
        Protected Overrides Sub OnEditControlEvent(ByRef EditItem As BusinessItem, ByVal sender As OblaTec.BW2Browser.Forms.Control, ByVal e As OblaTec.BW2Browser.Forms.ControlEventArg)
            If e.Name = "Click" Then
                Select Case sender.Name
                    Case "ButtonAddFields"
                        Try
                            ' The flag stays set for the whole loop of AddField calls, and the
                            ' Finally block clears it even when AddField throws, so it never stays
                            ' set after the click.
                            Me.m_AddingColumns = True
                            Dim Added As Boolean = False
                            With DirectCast(DirectCast(EditItem.Host("ListFields"), Tools.List).Value, ListItems)
                                For i = 0 To .Count - 1
                                    If .Item(i).Selected Then
                                        Me.AddField(.Item(i).CurrentCaption, True)
                                        Added = True
                                    End If
                                Next i
                            End With
                            ' Rebuilding the property and available lists happens only when at
                            ' least one field was selected, so a click on an empty selection
                            ' leaves the page unchanged.
                            If Added Then
                                Me.RefreshProperties(EditItem)
                                Me.RefreshAvailableList(EditItem)
                            End If
                        Finally
                            Me.m_AddingColumns = False
                        End Try

                    Case "ButtonRemoveFields"
                        Dim Removed As Boolean = False
                        ' The keys of ListAddedFields are the TGHeader objects put there by
                        ' AddHeadersToList through GetHeaderDescription, which is what makes the
                        ' cast of Key below valid.
                        With DirectCast(DirectCast(EditItem.Host("ListAddedFields"), Tools.List).Value, ListItems)
                            For i = 0 To .Count - 1
                                If .Item(i).Selected Then
                                    ' Removed becomes True only for headers that RemoveField
                                    ' reports as removed, so the lists are not refreshed when no
                                    ' removal succeeded.
                                    If Me.RemoveField(CType(.Item(i).Key, TGHeaders.TGHeader)) Then Removed = True
                                End If
                            Next i
                        End With
                        If Removed Then
                            Me.RefreshProperties(EditItem)
                            Me.RefreshAvailableList(EditItem)
                            ' False selects the used-fields button, matching the RowSelect
                            ' handling of ListAddedFields below.
                            Me.RefreshSelectionButton(EditItem, False)
                        End If

                    Case "ButtonAddDefaultColumns"
                        ' Unlike the add and remove buttons, this path reloads the grid data and
                        ' refills the whole edit page through OnFillEditProperties, because
                        ' AddDefaultColumns may add up to six columns at once.
                        Me.AddDefaultColumns()
                        OblaTec.BW2Browser.Forms.Control.HideBalloons(Nothing)
                        Me.RefreshData()
                        Me.OnFillEditProperties(EditItem)
                    Case "ButtonAddColumnsHidden"
                        Try
                            Me.m_AddingColumns = True
                            Dim Added As Boolean = False
                            ' Same loop as ButtonAddFields, except that AddField receives False as
                            ' its second argument instead of True.
                            With DirectCast(DirectCast(EditItem.Host("ListFields"), Tools.List).Value, ListItems)
                                For i = 0 To .Count - 1
                                    If .Item(i).Selected Then
                                        Me.AddField(.Item(i).CurrentCaption, False)
                                        Added = True
                                    End If
                                Next i
                            End With
                            If Added Then
                                Me.RefreshProperties(EditItem)
                                Me.RefreshAvailableList(EditItem)
                            End If
                        Finally
                            Me.m_AddingColumns = False
                        End Try
                    Case "ButtonAvailableFieldsSelectAll"
                        With DirectCast(DirectCast(EditItem.Host("ListFields"), Tools.List).Value, ListItems)
                            ' Toggle: when every item is already selected the selection is
                            ' cleared, otherwise all items are selected. The button caption is
                            ' then set to the opposite action, so it always names what the next
                            ' click will do. The Refresh call afterwards redraws the list with the
                            ' new selection.
                            If .AreAllSelected Then
                                .ClearSelection()
                                CType(sender, Button).CaptionKey = "SelectAll"
                            Else
                                .SelectAll()
                                CType(sender, Button).CaptionKey = "ClearSelection"
                            End If
                        End With
                        EditItem.Host("ListFields").Refresh()

                    Case "ButtonUsedFieldsSelectAll"
                        With DirectCast(DirectCast(EditItem.Host("ListAddedFields"), Tools.List).Value, ListItems)
                            If .AreAllSelected Then
                                .ClearSelection()
                                CType(sender, Button).CaptionKey = "SelectAll"
                            Else
                                .SelectAll()
                                CType(sender, Button).CaptionKey = "ClearSelection"
                            End If
                        End With
                        EditItem.Host("ListAddedFields").Refresh()

                    Case "ButtonRuleBrowseValue1"
                        ' Browsing runs only when a format rule is being edited, its header
                        ' resolves, a default business object info exists and the operator is
                        ' Equal or NotEqual. In any other case the click does nothing.
                        If Me.m_FormatRule IsNot Nothing _
                                AndAlso Me.m_FormatRule.Header(True) IsNot Nothing _
                                AndAlso Me.DefaultBusinessObjectInfo IsNot Nothing _
                                AndAlso (Me.m_FormatRule.Operator = Controls.Grid.TGRules.RuleOperator.Equal OrElse Me.m_FormatRule.Operator = Controls.Grid.TGRules.RuleOperator.NotEqual) Then
                            ' The two BrowseProperty overloads depend on the info type: a group
                            ' info also receives the header's translate format and the browse
                            ' button name. An info of any other type leads to no browse.
                            If TypeOf Me.DefaultBusinessObjectInfo Is BusinessObjectInfo Then
                                DirectCast(EditItem, EditGridItem).BrowseProperty(DirectCast(Me.DefaultBusinessObjectInfo, BusinessObjectInfo), Me.m_FormatRule.Header(True).FieldName, "RuleValue1", "InputRuleValue1")
                            ElseIf TypeOf Me.DefaultBusinessObjectInfo Is BusinessObjectGroupInfo Then
                                DirectCast(EditItem, EditGridItem).BrowseProperty(DirectCast(Me.DefaultBusinessObjectInfo, BusinessObjectGroupInfo), Me.m_FormatRule.Header(True).FieldName, Me.m_FormatRule.Header(True).m_TranslateFormat, "ButtonRuleBrowseValue1", "RuleValue1", "InputRuleValue1")
                            End If
                        End If

                    Case "ButtonResetOLAPDefaults"
                        ' Copies the five default OLAP values back into the current fields, then
                        ' writes each one to its edit property only when the page has that
                        ' property. This lets the reset work on pages that show only some of the
                        ' OLAP settings. The mixing ratio is written as an Integer.
                        Me.m_OLAPColsColorOuter = Me.m_OLAPDefaultColsColorOuter
                        Me.m_OLAPColsColorInner = Me.m_OLAPDefaultColsColorInner
                        Me.m_OLAPRowsColorOuter = Me.m_OLAPDefaultRowsColorOuter
                        Me.m_OLAPRowsColorInner = Me.m_OLAPDefaultRowsColorInner
                        Me.m_OLAPMixingRatio = Me.m_OLAPDefaultMixingRatio
                        If EditItem.Properties.Exists("OLAPColsColorOuter") Then
                            EditItem.Properties("OLAPColsColorOuter").Value = Me.m_OLAPColsColorOuter
                        End If
                        If EditItem.Properties.Exists("OLAPColsColorInner") Then
                            EditItem.Properties("OLAPColsColorInner").Value = Me.m_OLAPColsColorInner
                        End If
                        If EditItem.Properties.Exists("OLAPRowsColorOuter") Then
                            EditItem.Properties("OLAPRowsColorOuter").Value = Me.m_OLAPRowsColorOuter
                        End If
                        If EditItem.Properties.Exists("OLAPRowsColorInner") Then
                            EditItem.Properties("OLAPRowsColorInner").Value = Me.m_OLAPRowsColorInner
                        End If
                        If EditItem.Properties.Exists("OLAPMixingRatio") Then
                            EditItem.Properties("OLAPMixingRatio").Value = CInt(Me.m_OLAPMixingRatio)
                        End If


                End Select

            ElseIf e.Name = "RowSelect" Then
                Select Case sender.Name
                    Case "ListHeaders"
                        ' e("Key") carries the key object of the selected row, so for ListHeaders
                        ' it is the TGHeader. The column is also scrolled into view so that the
                        ' header being formatted is visible in the grid.
                        Dim Header As Grid.TGHeaders.TGHeader = DirectCast(e("Key"), Grid.TGHeaders.TGHeader)
                        Me.SetFormatHeader(Header, EditItem)
                        Me.MakeColumnVisible(Header)
                    Case "ListControls"
                        ' The keys of ListControls and ListRules are the FilterControl and TGRule
                        ' objects stored by GetFiltersListItems and GetRulesListItems.
                        Me.SetFormatFilterControl(DirectCast(e("Key"), Grid.Filters.FilterControl), EditItem, True)
                    Case "ListRules"
                        Me.SetFormatRule(DirectCast(e("Key"), TGRule), EditItem, True)
                    Case "ListFields"
                        ' True refreshes the available-fields selection button and False the
                        ' used-fields one.
                        Me.RefreshSelectionButton(EditItem, True)
                    Case "ListAddedFields"
                        Me.RefreshSelectionButton(EditItem, False)
                End Select
            End If
        End Sub

        Private Sub UpdatePropertyIndentOutdent(ByVal EditItem As BusinessItem)
            ' The indent/outdent toolbar option is editable only when the grid is hierarchical and
            ' hierarchical saving is allowed; in every other case it is read-only.
            If EditItem.Properties.Exists("TBShowIndent/Outdent") Then
                EditItem.Properties("TBShowIndent/Outdent").ReadOnly = Me.m_Style <> TreeGrid.StyleTypes.Hierarchical OrElse Not Me.m_HierarchicalAllowSave
            End If
        End Sub
        Private Sub UpdatePropertyHierarchicalAllowSave(ByVal EditItem As BusinessItem)
            Dim IsHierarchical As Boolean = (Me.m_Style = StyleTypes.Hierarchical)

            ' AllowSave is made writable before its value is assigned; its final ReadOnly state is
            ' set further down.
            EditItem.Properties("AllowSave").ReadOnly = False
            ' Saving as a hierarchy is forced off for any non-hierarchical style, so the value
            ' written next is False there.
            If Not IsHierarchical Then Me.m_HierarchicalAllowSave = False
            EditItem.Properties("AllowSave").Value = Me.m_HierarchicalAllowSave
            ' Hierarchical style, saving allowed and no parent column: SQLWhere is fixed to the
            ' tree-structure restriction and locked, and DefaultAsRestriction is locked as well.
            ' In every other combination both stay editable.
            If IsHierarchical AndAlso Me.m_HierarchicalAllowSave AndAlso Me.m_HierarchicalParentColumn = "" Then
                EditItem.Properties("SQLWhere").Value = "TreeStructureNode_TreeStructure_ID = [{Item_ID}]"
                EditItem.Properties("SQLWhere").ReadOnly = True

                EditItem.Properties("DefaultAsRestriction").ReadOnly = True

            Else
                EditItem.Properties("DefaultAsRestriction").ReadOnly = False

                EditItem.Properties("SQLWhere").ReadOnly = False
            End If
            ' Example: with no parent column set, AllowSave is read-only whatever the style; once
            ' a parent column is named, it becomes editable.
            EditItem.Properties("AllowSave").ReadOnly = (Me.m_HierarchicalParentColumn = "")

            If EditItem.Host.ControlNames.ContainsKey("InputHierarchicalAllowSave") Then
                ' The optional input control is shown only for the hierarchical style, and only
                ' when the page actually hosts it.
                EditItem.Host("InputHierarchicalAllowSave").Visible = IsHierarchical
            End If
        End Sub
#End Region

        ''' <summary>
        ''' Returns the failure instead of throwing, and Nothing when the statement builds and runs.
        ''' The "0 = 1" condition is always false, so GetTable checks the statement against the
        ''' database without returning rows. An empty statement is not run and counts as success.
        ''' </summary>
        Private Function CheckStatement() As Exception
            Dim Context As String = ""
            Try
                Context = Me.GetStatement("0 = 1", True, Nothing, True, True)
            Catch ex As Exception
                Return ex
            End Try
            If Context <> "" Then
                Try
                    Me.GetTable(Context)
                Catch ex As Exception
                    Return ex
                End Try
            End If

            Return Nothing

        End Function

        ''' <summary>
        ''' Adds a numeric suffix starting at 1 and raises it while the column lookup on m_Table
        ''' returns True. For Parent "Name" it tries "TranslatedName1", then "TranslatedName2", and
        ''' so on.
        ''' </summary>
        Private Function GetNewTranslatedName(ByVal Parent As String) As String
            Parent = "Translated" & Parent
            Dim Number As Integer = 1
            While Me.m_Table.Columns(Parent & Number)
                Number += 1
            End While

            Return Parent & Number
        End Function

        Private Function GetHeaderDescription(ByVal Header As TGHeaders.TGHeader, ByVal ListItems As ListItems) As ListItem
            ' The caption is followed by the field name in parentheses when the two differ. When
            ' the header has a translated name, that name is shown in place of the field name.
            Dim Result As String = Header.Caption

            If Header.m_TranslatedName = "" Then
                If Header.FieldName <> Header.Caption Then
                    Result &= " (" & Header.FieldName & ")"
                End If
            Else
                Result &= " (" & Header.m_TranslatedName & ")"
            End If

            Dim NewResult As String = Result
            Dim Counter As Integer = 0
            ' Keeps captions unique within the list being built. Example: if "Amount (AMT)" is
            ' already present, the next one becomes "Amount (AMT) (1)", then "Amount (AMT) (2)".
            ' The counter is raised before use, so the first suffix is 1.
            Do While ListItems.CaptionExists(NewResult)
                Counter += 1
                NewResult = Result & " (" & Counter & ")"
            Loop

            Return New ListItem(Header, NewResult, ListItems)

        End Function

        ''' <summary>
        ''' Returns a single-select list of column names filtered by ColumnType. The code's own
        ''' labels mark 0 as attributes and 1 and 2 as strings, and type 2 also accepts dates.
        ''' Columns come from an empty-result run of the grid's statement when one is set and the
        ''' table is not an extracted stream table, otherwise from m_Table itself.
        ''' </summary>
        Private Function GetColumnsListItems(ByVal ColumnType As Integer) As ListItems
            Dim Result As New ListItems(False)
            Result.Type = ListItems.ListItemsType.SingleSelect

            Dim NewTI As OblaTec.BW2Browser.Tools.Table
            If m_SQL <> "" AndAlso Me.m_SQL.Trim <> "" AndAlso Not Me.m_Table.IsExtractedStreamTable Then
                Dim Context As String = Me.GetStatement("0 = 1", False, Nothing, True, False)
                If Context <> "" Then
                    Try
                        NewTI = m_Portal.GetTable(Context)
                    Catch ex As Exception
                        ' A failing query yields an empty list rather than an exception.
                        Return Result
                    End Try
                End If

                ' Without a table, the list is returned without even the blank entry.
                If NewTI Is Nothing Then Return Result

            Else
                NewTI = Me.m_Table
            End If

            ' The blank first entry lets the user pick no column.
            Result.Add("", "")

            'Ajoute le champ du pere d'un treestructure au dropdown du OthersRuleColumn
            If ColumnType = 0 AndAlso Me.m_Style = StyleTypes.Hierarchical AndAlso Not Result.KeyExists(Me.m_HierarchicalBW2CodeColumn) Then
                ' For attribute lists in hierarchical style, the hierarchy code column is offered
                ' right after the blank entry even if the query does not return it.
                Result.Add(Me.m_HierarchicalBW2CodeColumn, Me.m_HierarchicalBW2CodeColumn)
            End If

            For i = 0 To NewTI.Columns.Count - 1
                With NewTI.Columns.Column(i)
                    ' Names already in the list are skipped, so the code column added above is not
                    ' listed twice.
                    If Not Result.KeyExists(.Name) Then
                        Select Case .DataType
                            Case OblaTec.BW2Global.DataTypeEnum.tString, OblaTec.BW2Global.DataTypeEnum.tString, OblaTec.BW2Global.DataTypeEnum.tString, OblaTec.BW2Global.DataTypeEnum.tString, OblaTec.BW2Global.DataTypeEnum.tString
                                Select Case ColumnType
                                    Case 0  'Attributes
                                        ' Attribute lists take only string columns that are not
                                        ' related columns.
                                        If (.DataType = OblaTec.BW2Global.DataTypeEnum.tString OrElse .DataType = OblaTec.BW2Global.DataTypeEnum.tString) AndAlso Not .IsRelated Then
                                            Result.Add(.Name, .Name)
                                        End If
                                    Case 1, 2  'String
                                        ' String lists leave out ID columns.
                                        If Not .IDColumn Then
                                            Result.Add(.Name, .Name)
                                        End If
                                End Select
                            Case OblaTec.BW2Global.DataTypeEnum.tDate
                                ' Date columns are listed only for ColumnType 2, and ID columns
                                ' are excluded.
                                If ColumnType = 2 Then
                                    If Not .IDColumn Then
                                        Result.Add(.Name, .Name)
                                    End If
                                End If
                            Case OblaTec.BW2Global.DataTypeEnum.tDate
                                If ColumnType = 3 Then
                                    If Not .IDColumn Then
                                        Result.Add(.Name, .Name)
                                    End If
                                End If
                            Case Else

                        End Select
                    End If
                End With
            Next i

            Return Result

        End Function

        ''' <summary>
        ''' Returns the multi-select list of fields the user can add. As a side effect it replaces
        ''' m_AvailableFieldsTable and, for plain statements, rebuilds m_ComputedColumns. A cube
        ''' statement takes its layout from m_CubeBI. Another statement runs with the always-false
        ''' "0 = 1" condition through the portal. Without a statement, or for an extracted stream
        ''' table, the layout comes from m_Table's definition.
        ''' </summary>
        Private Function GetFieldsListItems(ByVal GetNotUsedFields As Boolean) As ListItems
            Dim Result As New ListItems(False)
            Dim NewTI As OblaTec.BW2Browser.Tools.Table = Nothing

            Result.Type = ListItems.ListItemsType.MultiSelect

            If m_SQL <> "" AndAlso Me.m_SQL.Trim <> "" AndAlso Not Me.m_Table.IsExtractedStreamTable Then


                If IsCubeStatement() Then
                    If Me.m_CubeBI Is Nothing Then Return Result

                    Try
                        NewTI = Me.m_CubeBI.GetDataTableDefinition
                    Catch ex As Exception
                        Return Result
                    End Try
                Else
                    Dim Context As String = Me.GetStatement("0 = 1", False, Nothing, True, False)
                    If Context <> "" Then
                        Try
                            NewTI = m_Portal.GetTable(Context)

                            ' Column names are recorded before RaiseRefreshingData so that any
                            ' column added by its handlers can be told apart. Example: the query
                            ' returns A and B, and a handler adds C; m_ComputedColumns then holds
                            ' only C. The Hashtable check ignores repeated names.
                            m_ComputedColumns.Clear()
                            If NewTI IsNot Nothing Then
                                Dim AllColumnList As New Hashtable
                                For Idx As Integer = 0 To NewTI.Columns.Count - 1
                                    If AllColumnList.ContainsKey(NewTI.Columns.Column(Idx).Name) = False Then
                                        AllColumnList.Add(NewTI.Columns.Column(Idx).Name, True)
                                    End If
                                Next

                                Dim RefreshColumns As Boolean = Me.RaiseRefreshingData(NewTI, False)
                                For Idx As Integer = 0 To NewTI.Columns.Count - 1
                                    If AllColumnList.ContainsKey(NewTI.Columns.Column(Idx).Name) = False Then
                                        m_ComputedColumns.Add(NewTI.Columns.Column(Idx).Name)
                                    End If
                                Next

                                AllColumnList.Clear()
                                AllColumnList = Nothing

                                ' Specific columns are added only when RaiseRefreshingData returns
                                ' True.
                                If RefreshColumns Then
                                    Me.AddSpecificColumns()
                                End If

                            End If

                        Catch ex As Exception
                            ' On any failure the list comes back empty and m_AvailableFieldsTable
                            ' keeps its previous value.
                            Return Result
                        End Try
                    End If

                End If

            Else
                NewTI = Me.m_Table.GetTableDefinition
            End If

            If NewTI Is Nothing Then
                ' A missing layout still clears m_AvailableFieldsTable before the empty list is
                ' returned.
                Me.m_AvailableFieldsTable = NewTI
                Return Result
            End If


            Dim ShowItem_BW2Code As Boolean = True, ShowHasChildren As Boolean = True, ShowItemLocked As Boolean = True

            'Ajoute les champs mais enleve ceux deja utilises, a moins qu'il s'agit de champs 
            'special (item_bw2code pour treestructure ou itemLocked pour tous)
            If GetNotUsedFields AndAlso Me.m_ShowNotUsedAvailableFields AndAlso NewTI IsNot Nothing Then
                Dim Used As ListItems = Me.GetUsedFieldsListItems()
                For i = 0 To Used.Count - 1
                    Dim H As TGHeaders.TGHeader = CType(Used.Item(i).Key, TGHeaders.TGHeader)

                    Dim FieldName As String = ""
                    ' A translate format of the form "[{Name}]" also marks its inner field as
                    ' used. Substring(2, Length - 4) drops two characters at each end, so
                    ' "[{Code}]" (8 characters) gives "Code". All name comparisons here ignore
                    ' case.
                    If H.m_TranslateFormat <> "" AndAlso H.m_TranslateFormat.StartsWith("[{") Then
                        FieldName = H.m_TranslateFormat.Trim
                        FieldName = FieldName.Substring(2, FieldName.Length - 4)
                    End If

                    ' Matches are collected first and deleted only after the scan, so the
                    ' deletions do not shift the indexes the j loop is walking.
                    Dim Columns As New ArrayList
                    For j = 0 To NewTI.Columns.Count - 1
                        If String.Compare(H.FieldName, NewTI.Columns.Column(j).Name, True) = 0 Then
                            Columns.Add(NewTI.Columns.Column(j))
                        End If
                        If FieldName <> "" AndAlso String.Compare(FieldName, NewTI.Columns.Column(j).Name, True) = 0 Then
                            Columns.Add(NewTI.Columns.Column(j))
                        End If

                        ' These checks do not depend on j. They mark the hierarchy code,
                        ' has-children and item-locked columns as already used, which stops them
                        ' from being added again below.
                        If String.Compare(H.FieldName, Me.m_HierarchicalBW2CodeColumn, True) = 0 Then
                            ShowItem_BW2Code = False
                        End If
                        If String.Compare(H.FieldName, Me.m_HierarchicalBW2HasChildrenColumn, True) = 0 Then
                            ShowHasChildren = False
                        End If
                        If String.Compare(H.FieldName, Me.m_ItemLockedColumnName, True) = 0 Then
                            ShowItemLocked = False
                        End If

                    Next
                    For j = 0 To Columns.Count - 1
                        NewTI.Columns.Delete(CType(Columns(j), Tools.Column))
                    Next

                Next
            End If

            ' When filtering ran, the stored table holds only the columns left after the used ones
            ' were deleted.
            Me.m_AvailableFieldsTable = NewTI

            ' Special columns are placed ahead of the table's columns. The has-children column
            ' needs a parent column, and the item-locked column needs m_ShowItemLocked.
            If Me.m_Style = StyleTypes.Hierarchical Then
                If ShowItem_BW2Code AndAlso Not Result.KeyExists(Me.m_HierarchicalBW2CodeColumn) Then
                    Result.Add(Me.m_HierarchicalBW2CodeColumn, Me.m_HierarchicalBW2CodeColumn)
                End If
                If ShowHasChildren AndAlso Me.m_HierarchicalParentColumn <> "" AndAlso Not Result.KeyExists(Me.m_HierarchicalBW2HasChildrenColumn) Then
                    Result.Add(Me.m_HierarchicalBW2HasChildrenColumn, Me.m_HierarchicalBW2HasChildrenColumn)
                End If
            End If
            If ShowItemLocked AndAlso Me.m_ShowItemLocked AndAlso Not Result.KeyExists(Me.m_ItemLockedColumnName) Then
                Result.Add(Me.m_ItemLockedColumnName, Me.m_ItemLockedColumnName)
            End If
            For i = 0 To NewTI.Columns.Count - 1
                With NewTI.Columns.Column(i)
                    ' Related columns, names already listed and any name beginning with
                    ' "translated" (ignoring case and surrounding spaces) are left out.
                    If Not .IsRelated AndAlso Not Result.KeyExists(.Name) AndAlso Not .Name.Trim.StartsWith("translated", System.StringComparison.InvariantCultureIgnoreCase) Then
                        Result.Add(.Name, .Name)
                    End If
                End With
            Next i

            Return Result

        End Function

        ''' <summary>
        ''' Collects row group headers first, then the column group and measure headers for the OLAP
        ''' style or the column headers for the other styles, and finally the hidden and pool
        ''' headers. Captions are made unique across all of these collections, in this order.
        ''' </summary>
        Private Function GetUsedFieldsListItems() As ListItems
            Dim Result As New ListItems(False)

            'Ajoute les champs utilises
            AddHeadersToList(Me.m_RowGCHeaders, Result)
            If m_Style = StyleTypes.OLAP Then
                AddHeadersToList(Me.m_ColGCHeaders, Result)
                AddHeadersToList(Me.m_MeasuresHeaders, Result)
            Else
                AddHeadersToList(Me.m_ColumnHeaders, Result)
            End If
            AddHeadersToList(Me.m_HiddenHeaders, Result)
            AddHeadersToList(Me.m_PoolHeaders, Result)

            Return Result

        End Function

        Private Function GetFiltersListItems() As ListItems
            Dim Result As New ListItems(False)
            Dim Text As String = ""
            ' Each list key is the FilterControl itself. Repeated descriptions get " (1)", " (2)"
            ' and so on, in the same way as GetHeaderDescription.
            For Each Control As FilterControl In Me.m_FilterControls
                Dim Cpt As Integer
                Dim NewText As String = Control.GetDescription
                Text = NewText
                Cpt = 0
                Do While Result.CaptionExists(Text)
                    Cpt += 1
                    Text = NewText & " (" & Cpt & ")"
                Loop
                Result.Add(Control, Text)
            Next

            Return Result
        End Function

        ''' <summary>
        ''' Keys are the TGRule objects. After the rebuild, RuleToSelected is selected when given;
        ''' otherwise the row that was selected in the current rules list is selected again by its
        ''' key. An empty rule set selects nothing.
        ''' </summary>
        Private Function GetRulesListItems(Optional ByVal RuleToSelected As TGRule = Nothing) As ListItems
            Dim Result As New ListItems(False)
            Dim Selected As ListItem = Nothing

            If Me.m_ListRules IsNot Nothing AndAlso Me.m_ListRules.abf IsNot Nothing Then
                Selected = Me.m_ListRules.abf.SelectedItem
            End If

            For i = 0 To Me.m_Rules.Count - 1
                Dim Text As String = Me.m_Rules.Item(i).GetDescription
                Dim Cpt As Integer = 0
                Do While Result.CaptionExists(Text)
                    Cpt += 1
                    ' The suffix is always appended to the rule's original description, so repeats
                    ' read "X (1)", "X (2)" rather than stacking suffixes.
                    Text = Me.m_Rules(i).GetDescription & " (" & Cpt & ")"
                Loop
                Result.Add(Me.m_Rules(i), Text)
            Next

            If Result.Count > 0 Then
                If RuleToSelected IsNot Nothing Then
                    Result.GetItem(RuleToSelected).Selected = True
                ElseIf Selected IsNot Nothing Then
                    Result.GetItem(Selected.Key).Selected = True
                End If
            End If

            Return Result

        End Function

        Friend Sub AddDefaultColumns(Optional ByVal IsHandledByCode As Boolean = False)
            ' Reads the full field list (False turns off the removal of used fields), which also
            ' refreshes m_AvailableFieldsTable. For each name suffix it keeps the first column
            ' that ends with it, ignoring case; for example "T_Priority_Dimension_ID" fills
            ' Priority.
            Dim Fields As ListItems = Me.GetFieldsListItems(False)
            Dim Priority As String = "", Flag As String = "", AttachementCount As String = ""
            Dim Icon As String = "", ReminderText As String = "", BOID As String = ""
            Dim [Private] As String = ""

            For i = 0 To Fields.Count - 1
                Dim Column As String = CStr(Fields(i).m_Key)
                If Column.EndsWith("priority_dimension_id", System.StringComparison.InvariantCultureIgnoreCase) AndAlso Priority = "" Then
                    Priority = Column
                End If
                If Column.EndsWith("flag_dimension_id", System.StringComparison.InvariantCultureIgnoreCase) AndAlso Flag = "" Then
                    Flag = Column
                End If
                If Column.EndsWith("attachmentcount", System.StringComparison.InvariantCultureIgnoreCase) AndAlso AttachementCount = "" Then
                    AttachementCount = Column
                End If
                If Column.EndsWith("boid", System.StringComparison.InvariantCultureIgnoreCase) AndAlso BOID = "" Then
                    BOID = Column
                End If
                If Column.EndsWith("icon_dimension_id", System.StringComparison.InvariantCultureIgnoreCase) AndAlso Icon = "" Then
                    Icon = Column
                End If
                If Column.EndsWith("private_dimension_id", System.StringComparison.InvariantCultureIgnoreCase) AndAlso [Private] = "" Then
                    [Private] = Column
                End If
                If Column.EndsWith("reminderimage", System.StringComparison.InvariantCultureIgnoreCase) AndAlso ReminderText = "" Then
                    ReminderText = Column
                End If

                ' The scan stops once the six non-BOID columns are all found; BOID is not part of
                ' this check.
                If Icon <> "" AndAlso Priority <> "" AndAlso Flag <> "" AndAlso AttachementCount <> "" AndAlso [Private] <> "" AndAlso ReminderText <> "" Then Exit For
            Next i

            ' The icon column is preferred for the first column, and BOID is used only when no
            ' icon column exists. Columns are then added in a fixed order: this first column,
            ' flag, priority, reminder, attachment count and private, each only when found.
            Dim CheckCol As String = Icon
            If CheckCol = "" Then CheckCol = BOID
            If CheckCol <> "" Then Me.AddField(CheckCol, True)
            If Flag <> "" Then Me.AddField(Flag, True)
            If Priority <> "" Then Me.AddField(Priority, True)
            If ReminderText <> "" Then Me.AddField(ReminderText, True)
            If AttachementCount <> "" Then Me.AddField(AttachementCount, True)
            If [Private] <> "" Then Me.AddField([Private], True)

        End Sub

        Private Sub AddHeadersToList(ByVal Headers As TGHeaders, ByVal Li As ListItems)
            For i = 0 To Headers.Count - 1
                ' Internal columns are skipped, and each caption is made unique against the items
                ' already in Li, including those added from earlier collections.
                If Not Me.IsInternalColumn(Headers(i).FieldName) Then Li.Add(GetHeaderDescription(Headers(i), Li))
            Next
        End Sub


    End Class

End Namespace
#End If
