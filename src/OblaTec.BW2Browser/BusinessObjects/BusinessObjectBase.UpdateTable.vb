' Rebuilds the business item's property-definition table from the database schema of the tables
' that store the item. Column metadata is read from INFORMATION_SCHEMA for each table named by
' GetItemTables and merged into a fresh table by AddTable. Settings a user made on matching rows
' of the previous table in m_tbProperties are then copied over. The new table is sorted and passed
' to GetStatements, stored back in m_tbProperties and serialized into the TableProperties
' property. When a host is attached, the properties TreeGrid is also given the table.
Imports OblaTec.BW2Browser.Infos
Imports OblaTec.BW2Browser.Tools
Imports OblaTec.BW2Browser.Controls

Namespace BusinessObjects
    Partial Public Class BusinessObjectBase
        Inherits OverridableBusinessItem

        ' Update the table that contains the Business Item's properties
        <CallableAction(CallableActionMode.None)> Public Sub UpdateTable()

            ' Runs before anything else, so the rebuild starts from whatever state this call
            ' leaves the item in.
            UpdateXMLFields()

            ' Create/Get a new table for properties information
            Dim NewTable As New Table

            ' Add all the table fields to the table
            AddTableFields(NewTable)

            ' Get the tables
            Dim ItemTables() As String = GetItemTables()

            ' Get the property table information
            Dim PropertyTableQueries(ItemTables.GetUpperBound(0)) As String
            ' Both arrays are sized for every entry of ItemTables, but only the first intCount
            ' slots get filled, because blank table names are skipped.
            Dim PropertyTableNames(ItemTables.GetUpperBound(0)) As String

            ' Copy data from the source tables to the new table
            Dim intCount As Integer = 0
            ' intCount is the compacted index, so query i and name i always describe the same
            ' table, with no gaps between them.
            For intPropertyTable As Integer = 0 To ItemTables.GetUpperBound(0)
                ' Blank entries from GetItemTables are ignored and produce no query.
                If ItemTables(intPropertyTable) <> "" Then
                    ' Single quotes in the table name are doubled before being embedded in the SQL
                    ' literal, so a name A'B is sent as 'A''B'. Columns come back in their
                    ' declared order because of ORDER BY ORDINAL_POSITION.
                    PropertyTableQueries(intCount) = "SELECT COLUMN_NAME, IS_NULLABLE, DATA_TYPE, CHARACTER_MAXIMUM_LENGTH, COLUMN_DEFAULT, NUMERIC_PRECISION, NUMERIC_SCALE FROM INFORMATION_SCHEMA.COLUMNS WHERE TABLE_NAME = '" & Replace(ItemTables(intPropertyTable), "'", "''") & "' ORDER BY ORDINAL_POSITION"
                    ' Keeps the real table name at the same index as its query, so the result of
                    ' GetTables can be matched back to it by position.
                    PropertyTableNames(intCount) = ItemTables(intPropertyTable)
                    intCount += 1
                End If
            Next intPropertyTable

            ' Check if there are tables
            If intCount <= 0 Then
                ' With no usable tables, the previous table and its settings are replaced by an
                ' empty one that only has the standard fields, and NewTable is discarded.
                m_tbProperties = New Table
                ' The empty table still gets the same field layout, so the later SaveTable call
                ' and the grid see the expected columns.
                AddTableFields(m_tbProperties)
            Else

                ' Get the table
                Dim NewPropertiesTables() As Table = GetTables(PropertyTableQueries)

                ' Copy the values
                For intPropertyTable As Integer = 0 To NewPropertiesTables.GetUpperBound(0)
                    ' The 1-based position is formatted with three digits, giving "001" for the
                    ' first table and "002" for the second. The table name comes from the same
                    ' index as the query that produced the result.
                    AddTable(NewPropertiesTables(intPropertyTable), PropertyTableNames(intPropertyTable), Format(intPropertyTable + 1, "000"), NewTable, True)
                Next intPropertyTable

                ' Keep the old rows of the table so their settings can be carried over
                Dim oldRowlist As Hashtable = New Hashtable

                ' Add all rows
                If m_tbProperties IsNot Nothing Then
                    ' The old table is indexed by the combined table and property name so each new
                    ' row can find its previous settings in a single lookup.
                    For intCurrentOldGridRow As Integer = 0 To m_tbProperties.RowCount - 1
                        ' The key is the table name followed directly by the property name, with
                        ' no separator. Hashtable.Add throws if two old rows produce the same key.
                        oldRowlist.Add(CStr(m_tbProperties.GetValue(intCurrentOldGridRow, "Table")) & CStr(m_tbProperties.GetValue(intCurrentOldGridRow, "PropertyName")), intCurrentOldGridRow)
                    Next
                End If

                ' Save extension information
                For intCurrentGridRow As Integer = 0 To NewTable.RowCount - 1
                    ' Only rows that also existed in the previous table get settings copied. Rows
                    ' new to the schema keep the values AddTable gave them.
                    If oldRowlist.ContainsKey(CStr(NewTable.GetValue(intCurrentGridRow, "Table")) & CStr(NewTable.GetValue(intCurrentGridRow, "PropertyName"))) Then
                        ' intCount is reused here to hold the matching row index in the old table;
                        ' its earlier count of tables is no longer needed.
                        intCount = CInt(oldRowlist.Item(CStr(NewTable.GetValue(intCurrentGridRow, "Table")) & CStr(NewTable.GetValue(intCurrentGridRow, "PropertyName"))))
                        ' This check gates the group of Default, Min, Max, BrowseGUID and
                        ' ValidationRuleSQL, copying all five together.
                        If m_tbProperties.Columns("Default") Then
                            ' An empty old Default does not overwrite the value AddTable derived
                            ' for the new row. Min, Max, BrowseGUID and ValidationRuleSQL are
                            ' copied even when empty.
                            If CStr(m_tbProperties.GetValue(intCount, "Default")) <> "" Then NewTable.SetValue(intCurrentGridRow, "Default", m_tbProperties.GetValue(intCount, "Default"))
                            NewTable.SetValue(intCurrentGridRow, "Min", m_tbProperties.GetValue(intCount, "Min"))
                            NewTable.SetValue(intCurrentGridRow, "Max", m_tbProperties.GetValue(intCount, "Max"))
                            NewTable.SetValue(intCurrentGridRow, "BrowseGUID", m_tbProperties.GetValue(intCount, "BrowseGUID"))
                            NewTable.SetValue(intCurrentGridRow, "ValidationRuleSQL", m_tbProperties.GetValue(intCount, "ValidationRuleSQL"))
                        End If
                        ' Tag1 to Tag3 are copied under the same Description check, so they are
                        ' carried over only with it.
                        If m_tbProperties.Columns("Description") Then
                            NewTable.SetValue(intCurrentGridRow, "Tag1", m_tbProperties.GetValue(intCount, "Tag1"))
                            NewTable.SetValue(intCurrentGridRow, "Tag2", m_tbProperties.GetValue(intCount, "Tag2"))
                            NewTable.SetValue(intCurrentGridRow, "Tag3", m_tbProperties.GetValue(intCount, "Tag3"))
                            NewTable.SetValue(intCurrentGridRow, "Description", m_tbProperties.GetValue(intCount, "Description"))
                        End If
                        If m_tbProperties.Columns("UpdateParent") Then
                            NewTable.SetValue(intCurrentGridRow, "UpdateParent", m_tbProperties.GetValue(intCount, "UpdateParent"))
                        End If
                        If m_tbProperties.Columns("ListItems") Then
                            NewTable.SetValue(intCurrentGridRow, "ListItems", m_tbProperties.GetValue(intCount, "ListItems"))
                        End If
                        ' From here on, every setting missing from the old table gets a fixed
                        ' default instead of being left as AddTable set it. For example,
                        ' ListStrict becomes True.
                        If m_tbProperties.Columns("ListStrict") Then
                            NewTable.SetValue(intCurrentGridRow, "ListStrict", m_tbProperties.GetValue(intCount, "ListStrict"))
                        Else
                            NewTable.SetValue(intCurrentGridRow, "ListStrict", True)
                        End If
                        If m_tbProperties.Columns("DeleteMethod") Then
                            NewTable.SetValue(intCurrentGridRow, "DeleteMethod", m_tbProperties.GetValue(intCount, "DeleteMethod"))
                        Else
                            ' A missing DeleteMethod falls back to NoDelete.
                            NewTable.SetValue(intCurrentGridRow, "DeleteMethod", PropertyInfo.DeleteTypeEnum.NoDelete)
                        End If
                        If m_tbProperties.Columns("Editable") Then
                            NewTable.SetValue(intCurrentGridRow, "Editable", m_tbProperties.GetValue(intCount, "Editable"))
                        Else
                            ' A missing Editable setting falls back to Always.
                            NewTable.SetValue(intCurrentGridRow, "Editable", PropertyInfo.Editable.Always)
                        End If
                        If m_tbProperties.Columns("RegularExpression") Then
                            NewTable.SetValue(intCurrentGridRow, "RegularExpression", m_tbProperties.GetValue(intCount, "RegularExpression"))
                        Else
                            NewTable.SetValue(intCurrentGridRow, "RegularExpression", "")
                        End If
                        If m_tbProperties.Columns("TriggerPrecondition") Then
                            NewTable.SetValue(intCurrentGridRow, "TriggerPrecondition", m_tbProperties.GetValue(intCount, "TriggerPrecondition"))
                        Else
                            NewTable.SetValue(intCurrentGridRow, "TriggerPrecondition", "")
                        End If
                        If m_tbProperties.Columns("TriggerStatement") Then
                            NewTable.SetValue(intCurrentGridRow, "TriggerStatement", m_tbProperties.GetValue(intCount, "TriggerStatement"))
                        Else
                            NewTable.SetValue(intCurrentGridRow, "TriggerStatement", "")
                        End If
                        If m_tbProperties.Columns("TriggerEveryTime") Then
                            NewTable.SetValue(intCurrentGridRow, "TriggerEveryTime", m_tbProperties.GetValue(intCount, "TriggerEveryTime"))
                        Else
                            ' A missing trigger frequency falls back to everytime.
                            NewTable.SetValue(intCurrentGridRow, "TriggerEveryTime", PropertyInfo.TriggerOccurence.everytime)
                        End If
                        If m_tbProperties.Columns("AutoNumber") Then
                            NewTable.SetValue(intCurrentGridRow, "AutoNumber", m_tbProperties.GetValue(intCount, "AutoNumber"))
                        Else
                            NewTable.SetValue(intCurrentGridRow, "AutoNumber", PropertyInfo.AutoNumberType.No)
                        End If
                        If m_tbProperties.Columns("AutoNumberKey") Then
                            NewTable.SetValue(intCurrentGridRow, "AutoNumberKey", m_tbProperties.GetValue(intCount, "AutoNumberKey"))
                        Else
                            NewTable.SetValue(intCurrentGridRow, "AutoNumberKey", "")
                        End If
                        If m_tbProperties.Columns("ContentType") Then
                            NewTable.SetValue(intCurrentGridRow, "ContentType", m_tbProperties.GetValue(intCount, "ContentType"))
                        Else
                            ' A missing ContentType falls back to ctNormal.
                            NewTable.SetValue(intCurrentGridRow, "ContentType", PropertyInfo.ContentType.ctNormal)
                        End If
                        If m_tbProperties.Columns("LookUp") Then
                            NewTable.SetValue(intCurrentGridRow, "LookUp", m_tbProperties.GetValue(intCount, "LookUp"))
                        Else
                            NewTable.SetValue(intCurrentGridRow, "LookUp", PropertyInfo.LookUpType.No)
                        End If
                        If m_tbProperties.Columns("LookUpKey") Then
                            NewTable.SetValue(intCurrentGridRow, "LookUpKey", m_tbProperties.GetValue(intCount, "LookUpKey"))
                        Else
                            NewTable.SetValue(intCurrentGridRow, "LookUpKey", "")
                        End If
                        If m_tbProperties.Columns("LookUpDestField") Then
                            NewTable.SetValue(intCurrentGridRow, "LookUpDestField", m_tbProperties.GetValue(intCount, "LookUpDestField"))
                        Else
                            NewTable.SetValue(intCurrentGridRow, "LookUpDestField", "")
                        End If
                        If m_tbProperties.Columns("SynchronizeWithProperty") Then
                            NewTable.SetValue(intCurrentGridRow, "SynchronizeWithProperty", m_tbProperties.GetValue(intCount, "SynchronizeWithProperty"))
                        Else
                            NewTable.SetValue(intCurrentGridRow, "SynchronizeWithProperty", "")
                        End If
                        If m_tbProperties.Columns("RequiresValue") Then
                            NewTable.SetValue(intCurrentGridRow, "RequiresValue", m_tbProperties.GetValue(intCount, "RequiresValue"))
                        Else
                            ' RequiresValue and RecommendedValue both default to False when the
                            ' old table lacks them.
                            NewTable.SetValue(intCurrentGridRow, "RequiresValue", False)
                        End If
                        If m_tbProperties.Columns("RecommendedValue") Then
                            NewTable.SetValue(intCurrentGridRow, "RecommendedValue", m_tbProperties.GetValue(intCount, "RecommendedValue"))
                        Else
                            NewTable.SetValue(intCurrentGridRow, "RecommendedValue", False)
                        End If
                        If m_tbProperties.Columns("SQL_Calculation") Then
                            ' Appending "" turns a Nothing read from the old cell into an empty
                            ' string, so the new cell never holds Nothing.
                            NewTable.SetValue(intCurrentGridRow, "SQL_Calculation", CStr(m_tbProperties.GetValue(intCount, "SQL_Calculation")) & "")
                        Else
                            NewTable.SetValue(intCurrentGridRow, "SQL_Calculation", "")
                        End If
                        If m_tbProperties.Columns("UpdateParentBOProperty") Then
                            NewTable.SetValue(intCurrentGridRow, "UpdateParentBOProperty", m_tbProperties.GetValue(intCount, "UpdateParentBOProperty"))
                        Else
                            NewTable.SetValue(intCurrentGridRow, "UpdateParentBOProperty", "")
                        End If
                        If m_tbProperties.Columns("UpdateParentUpdateProperty") Then
                            NewTable.SetValue(intCurrentGridRow, "UpdateParentUpdateProperty", m_tbProperties.GetValue(intCount, "UpdateParentUpdateProperty"))
                        Else
                            NewTable.SetValue(intCurrentGridRow, "UpdateParentUpdateProperty", "")
                        End If
                        If m_tbProperties.Columns("ValidationRuleRecommendedSQL") Then
                            NewTable.SetValue(intCurrentGridRow, "ValidationRuleRecommendedSQL", m_tbProperties.GetValue(intCount, "ValidationRuleRecommendedSQL"))
                        Else
                            NewTable.SetValue(intCurrentGridRow, "ValidationRuleRecommendedSQL", "")
                        End If

                        ' Get the mapped properties
                        For intCount2 As Integer = 0 To EditPropertyItem.MappedProperties.GetUpperBound(0)
                            ' The same copy-or-default rule is applied to each name in
                            ' EditPropertyItem.MappedProperties, with its type taken from
                            ' MappedPropertyTypes at the same index.
                            If m_tbProperties.Columns(EditPropertyItem.MappedProperties(intCount2)) Then
                                ' Copy the property
                                NewTable.SetValue(intCurrentGridRow, EditPropertyItem.MappedProperties(intCount2), m_tbProperties.GetValue(intCount, EditPropertyItem.MappedProperties(intCount2)))
                            Else
                                ' Set default value instead
                                Dim dfValue As Object = Nothing

                                ' The default depends on the mapped data type: 0 for integer,
                                ' decimal and ID, False for boolean, and "" for string and GUID.
                                Select Case BusinessProperties.GetPropertyDatatype(EditPropertyItem.MappedPropertyTypes(intCount2))
                                    Case BusinessProperty.BusinessPropertyDataTypeEnum.tInteger, BusinessProperty.BusinessPropertyDataTypeEnum.tDecimal, BusinessProperty.BusinessPropertyDataTypeEnum.tID
                                        dfValue = 0
                                    Case BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean
                                        dfValue = False
                                    Case BusinessProperty.BusinessPropertyDataTypeEnum.tString, BusinessProperty.BusinessPropertyDataTypeEnum.tGUID
                                        dfValue = ""
                                End Select

                                ' For any other data type no case matches, so dfValue stays
                                ' Nothing and that is what gets written.
                                NewTable.SetValue(intCurrentGridRow, EditPropertyItem.MappedProperties(intCount2), dfValue)
                            End If
                        Next
                    End If
                Next

                ' Any existing sort keys are replaced by a single key on the SortHint column.
                NewTable.SortIndexes.Clear()
                NewTable.SortIndexes.Add(NewTable.Columns.Column("SortHint").Index, False, SortAsDataTypes.asNormal)
                ' The sort is applied before GetStatements because that method starts a new
                ' statement each time the table name changes between consecutive rows.
                NewTable.SortIndexes.Sort()

                ' Get the statements
                GetStatements(NewTable)

                ' Set the table
                m_tbProperties = NewTable
            End If

            ' Save the table
            Properties("TableProperties").Value = SaveTable(m_tbProperties)

            ' Update the grid's inner table
            If Host IsNot Nothing Then
                ' The grid gets the same table object held in m_tbProperties, not a copy. CType
                ' throws if the host's TGProperties entry is not a TreeGrid.
                CType(Host("TGProperties"), TreeGrid).InnerTable = m_tbProperties
                ' Called only after the grid holds the new table.
                Call SetCacheListItems()
            End If

        End Sub

        ''' <summary>
        ''' Groups consecutive rows of NewTable by their Table value and builds one SELECT per group
        ''' that lists the group's property names as columns. Rows whose Table displays as tbw2Items
        ''' are skipped. Rows T1.Name, T1.Size, T2.Color give two statements, starting with "SELECT
        ''' Name, Size FROM T1 WHERE &lt;prefix&gt;ID = [{ITEM_ID}]", where the prefix comes from
        ''' the table's configuration.
        ''' </summary>
        Private Sub GetStatements(ByVal NewTable As Table)

            ' Starts as Nothing, which VB compares as an empty string, so the first non-skipped
            ' row with a non-empty table name opens the first group.
            Dim StatementTableName As String
            ' Starts at -1 so that the first group change increments it to index 0 before anything
            ' is stored.
            Dim StatementNumber As Integer = -1
            ' Fixed capacity of 501 column slots for the first group. A group with more columns
            ' raises IndexOutOfRangeException.
            Dim Statement() As String = New String(500) {}
            ' Holds at most 501 statements, one per contiguous table group.
            Dim Statements() As String = New String(500) {}
            Dim StatementCount As Integer = 0

            ' Loop through all the properties
            For intProperty As Integer = 0 To NewTable.RowCount - 1
                ' Check if it is the table
                If NewTable.GetDisplayValue(intProperty, "Table") <> "tbw2Items" Then
                    ' Check if we are in another table
                    If StatementTableName <> CStr(NewTable.GetValue(intProperty, "Table")) Then
                        ' A table change closes the previous group, but only if it collected at
                        ' least one column.
                        If StatementCount > 0 Then
                            ' Add to the statement
                            ReDim Preserve Statement(0 To StatementCount - 1)
                            ' [{ITEM_ID}] is left in the text as a literal placeholder; no item ID
                            ' is substituted here.
                            Statements(StatementNumber) = "SELECT " & Join(Statement, ", ") & " FROM " & StatementTableName & " WHERE " & Portal.ConfigurationInfo.GetTableInfo(StatementTableName).Prefix & "ID = [{ITEM_ID}]"
                            ' Later groups start with a fresh buffer of 301 slots.
                            Statement = New String(300) {}
                        End If

                        ' Reset counters
                        StatementCount = 0
                        ' Advances the statement index once per table change, including the first.
                        StatementNumber += 1

                        ' Set table name
                        StatementTableName = CStr(NewTable.GetValue(intProperty, "Table"))
                    End If

                    ' Add property to the statement
                    Statement(StatementCount) = CStr(NewTable.GetValue(intProperty, "PropertyName"))

                    ' Increment
                    StatementCount += 1
                End If
            Next

            ' Add last statement
            If StatementCount > 0 Then
                ' Trimming to the exact count keeps Join from adding trailing ", " separators for
                ' unused slots.
                ReDim Preserve Statement(0 To StatementCount - 1)
                ' Closes the final group, which is never closed inside the loop because no later
                ' table change follows it.
                Statements(StatementNumber) = "SELECT " & Join(Statement, ", ") & " FROM " & StatementTableName & " WHERE " & Portal.ConfigurationInfo.GetTableInfo(StatementTableName).Prefix & "ID = [{ITEM_ID}]"
                ' StatementNumber ends equal to the number of statements built.
                StatementNumber += 1
            End If

        End Sub


    End Class
End Namespace
