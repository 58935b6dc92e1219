' Keeps the business object's property table in step with its list of item tables, and moves
' property, layout and action data between that table, the saved item properties and the
' clipboard. RefreshTable rebuilds the table from GetItemTables. It keeps the rows of tables that
' are still listed, fills in absent columns with defaults, and uses AddTable to read column
' metadata from INFORMATION_SCHEMA for listed tables that have no rows yet. The result replaces
' m_tbProperties, is serialized by SaveTable into the TableProperties item property, and is shown
' in the TGProperties grid when a host exists. OnCheckForSave and OnBeforeSave check the object
' and serialize each held table before a save. The copy and paste actions exchange property rows
' through the BW2PropertyInfos clipboard format.
Imports OblaTec.BW2Browser.Infos
Imports OblaTec.BW2Browser.Interfaces
Imports OblaTec.BW2Global.Shared
Imports OblaTec.BW2Global
Imports Nortavex

Namespace BusinessObjects
    Partial Public Class BusinessObjectBase
        Inherits OverridableBusinessItem

        ''' <summary>
        ''' On the first call this only creates a table with the standard fields. Later calls build
        ''' a replacement table, tbNew, while reading the old m_tbProperties throughout, and swap it
        ''' in at the end.
        ''' </summary>
        Private Sub RefreshTable()
            'Instead of reading all templates, only read those that we find in this BO.
            If m_tbProperties Is Nothing Then
                m_tbProperties = New Tools.Table
                AddTableFields(m_tbProperties)
            Else

                Dim tbNew = New Tools.Table
                AddTableFields(tbNew)

                ' tbTables starts with every listed item table and loses each one found among the
                ' old rows. Whatever remains afterwards has no rows yet and is read from the
                ' database. A table name listed twice makes Hashtable.Add throw.
                Dim tbTables = New Hashtable
                Dim HashtableSortHint = New Hashtable


                'Add all potential item tables
                Dim SortHint As Integer
                ' With no item tables the upper bound is -1, so the table loop does nothing, every
                ' old row is skipped and tbNew ends up with no rows.
                Dim ItemTables() = GetItemTables()
                Dim ItemTablesEmpty(ItemTables.GetUpperBound(0)) As String
                Dim LastTable As String
                Dim TableExists As Boolean
                Dim Counter As Integer
                Dim RowCount As Integer
                Dim SortHintString As String
                Dim NewTableRowCount As Integer
                For SortHint = 0 To ItemTables.GetUpperBound(0)
                    tbTables.Add(ItemTables(SortHint), False)
                    ' Each table's prefix is its list position plus 2, so for ItemTables
                    ' "Orders;Lines" Orders gets 2 and Lines gets 3.
                    HashtableSortHint.Add(ItemTables(SortHint), SortHint + 2)
                Next
                ' SortHint is reused here as the row index into the old table. Old rows must be
                ' grouped by table. The first run of a table removes it from tbTables, so a later
                ' separate run of the same table fails ContainsKey and is dropped, as are rows of
                ' tables no longer listed.
                For SortHint = 0 To m_tbProperties.RowCount - 1
                    If LastTable <> CType(m_tbProperties.GetValue(SortHint, "Table"), String) Then
                        TableExists = tbTables.ContainsKey(m_tbProperties.GetValue(SortHint, "Table"))
                        If TableExists Then
                            Counter = 1
                            LastTable = CType(m_tbProperties.GetValue(SortHint, "Table"), String)
                            tbTables.Remove(LastTable)
                            ' The table prefix is formatted to three digits, so 3 becomes "003".
                            SortHintString = Format(CType(HashtableSortHint.Item(LastTable), Integer), "000")
                            'Find element count
                            RowCount = 0
                            Dim l As Integer
                            l = SortHint
                            ' Counts the contiguous rows of this table from the current row, so
                            ' tbNew gets exactly that many rows in one Rows.Add call before they
                            ' are filled.
                            While l <= m_tbProperties.RowCount - 1 AndAlso CType(m_tbProperties.GetValue(l, "Table"), String) = LastTable
                                RowCount = RowCount + 1
                                l += 1
                            End While
                            tbNew.Rows.Add(RowCount)
                        End If
                    End If
                    ' TableExists carries over from the first row of a run, so all rows of a kept
                    ' table are copied and all rows of a dropped table are skipped.
                    ' NewTableRowCount is the write position in tbNew and advances only on copied
                    ' rows.
                    If TableExists Then

                        ' The sort key is the table prefix plus a four-digit position within the
                        ' table. The third row of the table with prefix "003" gets "0030003",
                        ' which keeps rows grouped in item table order when sorted as text.
                        tbNew.SetValue(NewTableRowCount, "SortHint", SortHintString & Format(Counter, "0000"))
                        tbNew.SetValue(NewTableRowCount, "Table", LastTable)
                        tbNew.SetValue(NewTableRowCount, "PropertyName", m_tbProperties.GetValue(SortHint, "PropertyName"))
                        tbNew.SetValue(NewTableRowCount, "SQLDatatype", m_tbProperties.GetValue(SortHint, "SQLDatatype"))
                        tbNew.SetValue(NewTableRowCount, "Default", m_tbProperties.GetValue(SortHint, "Default"))
                        tbNew.SetValue(NewTableRowCount, "Min", m_tbProperties.GetValue(SortHint, "Min"))
                        tbNew.SetValue(NewTableRowCount, "Max", m_tbProperties.GetValue(SortHint, "Max"))
                        tbNew.SetValue(NewTableRowCount, "BrowseGUID", m_tbProperties.GetValue(SortHint, "BrowseGUID"))
                        tbNew.SetValue(NewTableRowCount, "ValidationRuleSQL", m_tbProperties.GetValue(SortHint, "ValidationRuleSQL"))
                        ' The optional columns below are copied when the old table has them,
                        ' otherwise a fixed default is written, so an old table lacking a column
                        ' still yields a full row. ListItems has no default and stays unset when
                        ' absent.
                        If m_tbProperties.Columns("ListItems") Then
                            tbNew.SetValue(NewTableRowCount, "ListItems", m_tbProperties.GetValue(SortHint, "ListItems"))
                        End If
                        If m_tbProperties.Columns("ListStrict") Then
                            tbNew.SetValue(NewTableRowCount, "ListStrict", m_tbProperties.GetValue(SortHint, "ListStrict"))
                        Else
                            tbNew.SetValue(NewTableRowCount, "ListStrict", True)
                        End If
                        If m_tbProperties.Columns("MaxLength") Then
                            tbNew.SetValue(NewTableRowCount, "MaxLength", m_tbProperties.GetValue(SortHint, "MaxLength"))
                        Else
                            tbNew.SetValue(NewTableRowCount, "MaxLength", 0)
                        End If
                        If m_tbProperties.Columns("AllowNull") Then
                            tbNew.SetValue(NewTableRowCount, "AllowNull", m_tbProperties.GetValue(SortHint, "AllowNull"))
                        Else
                            tbNew.SetValue(NewTableRowCount, "AllowNull", False)
                        End If
                        If m_tbProperties.Columns("DeleteMethod") Then
                            tbNew.SetValue(NewTableRowCount, "DeleteMethod", m_tbProperties.GetValue(SortHint, "DeleteMethod"))
                        Else
                            tbNew.SetValue(NewTableRowCount, "DeleteMethod", 0)
                        End If
                        If m_tbProperties.Columns("Editable") Then
                            tbNew.SetValue(NewTableRowCount, "Editable", m_tbProperties.GetValue(SortHint, "Editable"))
                        Else
                            tbNew.SetValue(NewTableRowCount, "Editable", 0)
                        End If
                        If m_tbProperties.Columns("RegularExpression") Then
                            tbNew.SetValue(NewTableRowCount, "RegularExpression", m_tbProperties.GetValue(SortHint, "RegularExpression"))
                        Else
                            tbNew.SetValue(NewTableRowCount, "RegularExpression", "")
                        End If
                        If m_tbProperties.Columns("TriggerPrecondition") Then
                            tbNew.SetValue(NewTableRowCount, "TriggerPrecondition", m_tbProperties.GetValue(SortHint, "TriggerPrecondition"))
                        Else
                            tbNew.SetValue(NewTableRowCount, "TriggerPrecondition", "")
                        End If
                        If m_tbProperties.Columns("TriggerStatement") Then
                            tbNew.SetValue(NewTableRowCount, "TriggerStatement", m_tbProperties.GetValue(SortHint, "TriggerStatement"))
                        Else
                            tbNew.SetValue(NewTableRowCount, "TriggerStatement", "")
                        End If
                        If m_tbProperties.Columns("TriggerEveryTime") Then
                            tbNew.SetValue(NewTableRowCount, "TriggerEveryTime", m_tbProperties.GetValue(SortHint, "TriggerEveryTime"))
                        Else
                            tbNew.SetValue(NewTableRowCount, "TriggerEveryTime", 1)
                        End If
                        If m_tbProperties.Columns("ContentType") Then
                            tbNew.SetValue(NewTableRowCount, "ContentType", m_tbProperties.GetValue(SortHint, "ContentType"))
                        Else
                            ' Rows from a table without a ContentType column are treated as normal
                            ' content.
                            tbNew.SetValue(NewTableRowCount, "ContentType", PropertyInfo.ContentType.ctNormal)
                        End If
                        If m_tbProperties.Columns("AutoNumber") Then
                            tbNew.SetValue(NewTableRowCount, "AutoNumber", m_tbProperties.GetValue(SortHint, "AutoNumber"))
                        Else
                            tbNew.SetValue(NewTableRowCount, "AutoNumber", 0)
                        End If
                        If m_tbProperties.Columns("AutoNumberKey") Then
                            tbNew.SetValue(NewTableRowCount, "AutoNumberKey", m_tbProperties.GetValue(SortHint, "AutoNumberKey"))
                        Else
                            tbNew.SetValue(NewTableRowCount, "AutoNumberKey", "")
                        End If
                        If m_tbProperties.Columns("LookUp") Then
                            tbNew.SetValue(NewTableRowCount, "LookUp", m_tbProperties.GetValue(SortHint, "LookUp"))
                        Else
                            tbNew.SetValue(NewTableRowCount, "LookUp", 0)
                        End If
                        If m_tbProperties.Columns("LookUpKey") Then
                            tbNew.SetValue(NewTableRowCount, "LookUpKey", m_tbProperties.GetValue(SortHint, "LookUpKey"))
                        Else
                            tbNew.SetValue(NewTableRowCount, "LookUpKey", "")
                        End If
                        If m_tbProperties.Columns("LookUpDestField") Then
                            tbNew.SetValue(NewTableRowCount, "LookUpDestField", m_tbProperties.GetValue(SortHint, "LookUpDestField"))
                        Else
                            tbNew.SetValue(NewTableRowCount, "LookUpDestField", "")
                        End If
                        If m_tbProperties.Columns("DBDefault") Then
                            tbNew.SetValue(NewTableRowCount, "DBDefault", m_tbProperties.GetValue(SortHint, "DBDefault"))
                        Else
                            tbNew.SetValue(NewTableRowCount, "DBDefault", "")
                        End If
                        If m_tbProperties.Columns("SynchronizeWithProperty") Then
                            tbNew.SetValue(NewTableRowCount, "SynchronizeWithProperty", m_tbProperties.GetValue(SortHint, "SynchronizeWithProperty"))
                        Else
                            tbNew.SetValue(NewTableRowCount, "SynchronizeWithProperty", "")
                        End If
                        If m_tbProperties.Columns("AllowNull") Then
                            tbNew.SetValue(NewTableRowCount, "AllowNull", m_tbProperties.GetValue(SortHint, "AllowNull"))
                        Else
                            tbNew.SetValue(NewTableRowCount, "AllowNull", "")
                        End If
                        If m_tbProperties.Columns("RequiresValue") Then
                            tbNew.SetValue(NewTableRowCount, "RequiresValue", m_tbProperties.GetValue(SortHint, "RequiresValue"))
                        Else
                            tbNew.SetValue(NewTableRowCount, "RequiresValue", "")
                        End If
                        If m_tbProperties.Columns("RecommendedValue") Then
                            tbNew.SetValue(NewTableRowCount, "RecommendedValue", m_tbProperties.GetValue(SortHint, "RecommendedValue"))
                        Else
                            tbNew.SetValue(NewTableRowCount, "RecommendedValue", False)
                        End If
                        If m_tbProperties.Columns("SQL_Calculation") Then
                            ' Appending an empty string turns a Nothing value into an empty
                            ' string.
                            tbNew.SetValue(NewTableRowCount, "SQL_Calculation", CType(m_tbProperties.GetValue(SortHint, "SQL_Calculation"), String) & "")
                        Else
                            tbNew.SetValue(NewTableRowCount, "SQL_Calculation", "")
                        End If
                        If m_tbProperties.Columns("UpdateParentBOProperty") Then
                            tbNew.SetValue(NewTableRowCount, "UpdateParentBOProperty", m_tbProperties.GetValue(SortHint, "UpdateParentBOProperty"))
                        Else
                            tbNew.SetValue(NewTableRowCount, "UpdateParentBOProperty", "")
                        End If
                        If m_tbProperties.Columns("UpdateParentUpdateProperty") Then
                            tbNew.SetValue(NewTableRowCount, "UpdateParentUpdateProperty", m_tbProperties.GetValue(SortHint, "UpdateParentUpdateProperty"))
                        Else
                            tbNew.SetValue(NewTableRowCount, "UpdateParentUpdateProperty", "")
                        End If
                        If m_tbProperties.Columns("ValidationRuleRecommendedSQL") Then
                            tbNew.SetValue(NewTableRowCount, "ValidationRuleRecommendedSQL", m_tbProperties.GetValue(SortHint, "ValidationRuleRecommendedSQL"))
                        Else
                            tbNew.SetValue(NewTableRowCount, "ValidationRuleRecommendedSQL", "")
                        End If
                        ' Every name in EditPropertyItem.MappedProperties is carried over as well.
                        ' When the old table lacks it, the default follows the mapped type: False
                        ' for booleans, an empty string for GUIDs and strings, 0 for integer,
                        ' decimal and ID types, and Nothing for any other type.
                        For j As Integer = 0 To EditPropertyItem.MappedProperties.GetUpperBound(0)
                            If m_tbProperties.Columns(EditPropertyItem.MappedProperties(j)) Then
                                tbNew.SetValue(NewTableRowCount, EditPropertyItem.MappedProperties(j), m_tbProperties.GetValue(SortHint, EditPropertyItem.MappedProperties(j)))
                            Else
                                Dim DefaultValue As Object = Nothing
                                Select Case BusinessProperties.GetPropertyDatatype(EditPropertyItem.MappedPropertyTypes(j))
                                    Case BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean
                                        DefaultValue = False
                                    Case BusinessProperty.BusinessPropertyDataTypeEnum.tGUID, BusinessProperty.BusinessPropertyDataTypeEnum.tString

                                        DefaultValue = ""
                                    Case BusinessProperty.BusinessPropertyDataTypeEnum.tInteger, BusinessProperty.BusinessPropertyDataTypeEnum.tDecimal, BusinessProperty.BusinessPropertyDataTypeEnum.tID
                                        DefaultValue = 0
                                End Select
                                tbNew.SetValue(NewTableRowCount, EditPropertyItem.MappedProperties(j), DefaultValue)
                            End If
                        Next
                        NewTableRowCount += 1

                        Counter += 1
                    End If

                Next
                ' Listed tables with no rows in the old table are read from
                ' INFORMATION_SCHEMA.COLUMNS, one query per table, in column order.
                If tbTables.Count > 0 Then

                    Dim de As DictionaryEntry

                    Dim sql As String()
                    ReDim sql(tbTables.Count - 1)
                    Dim tables As String()
                    ReDim tables(tbTables.Count - 1)
                    Dim iMissing = 0

                    ' The tables and sql arrays are filled in the same pass, so the Hashtable's
                    ' enumeration order does not matter. Result i of GetTables is paired with
                    ' tables(i) below. Single quotes in a table name are doubled inside the SQL
                    ' literal.
                    For Each de In tbTables
                        tables(iMissing) = CType(de.Key, String)
                        sql(iMissing) = "SELECT COLUMN_NAME, IS_NULLABLE, DATA_TYPE, CHARACTER_MAXIMUM_LENGTH, NUMERIC_PRECISION, COLUMN_DEFAULT, NUMERIC_SCALE FROM INFORMATION_SCHEMA.COLUMNS WHERE TABLE_NAME = '" & tables(iMissing).Replace("'", "''") & "' ORDER BY ORDINAL_POSITION"
                        iMissing += 1
                    Next
                    Dim MissingTB = Me.GetTables(sql)
                    Dim iMissingTB As Integer
                    For iMissingTB = 0 To MissingTB.GetUpperBound(0)
                        ' Each new table's columns are appended with that table's own prefix, so
                        ' they sort into its place in the item table order.
                        AddTable(MissingTB(iMissingTB), tables(iMissingTB), Format(CType(HashtableSortHint.Item(tables(iMissingTB)), Integer), "000"), tbNew, True)
                    Next
                End If
                ' Replaces any sort indexes with a single one on SortHint, so rows appended by
                ' AddTable move next to their table's position among the kept tables.
                tbNew.SortIndexes.Clear()
                tbNew.SortIndexes.Add(tbNew.Columns.Column("SortHint").Index, False, Tools.SortAsDataTypes.asNormal)
                tbNew.SortIndexes.Sort()

                GetStatements(tbNew)
                m_tbProperties = tbNew

                'We dont save the table via Save Commands as this would make the code extremly complicated

                Properties.Item("TableProperties").Value = SaveTable(m_tbProperties)
                ' The grid held the old table, so when a host is present the grid is pointed at
                ' the new table and redrawn.
                If Not Host Is Nothing Then
                    Dim TGProperties = CType(Host.Control("TGProperties"), Controls.TreeGrid)
                    TGProperties.InnerTable = m_tbProperties
                    TGProperties.RefreshData()
                End If
            End If
        End Sub

        ''' <summary>
        ''' Serializes a table through a BinaryWriter over a memory stream. A Nothing table yields
        ''' an empty array rather than Nothing, so the item property it feeds always receives an
        ''' array.
        ''' </summary>
        Friend Function SaveTable(ByVal tb As Tools.Table) As Byte()
            If tb Is Nothing Then
                Return New Byte() {}
            End If
            Dim memStream As New IO.MemoryStream
            Dim bw As New IO.BinaryWriter(memStream)
            tb.m_T.WriteToBinaryWriter(bw)
            Dim arr As Byte() = memStream.ToArray
            bw.Close()
            memStream.Close()
            Return arr
        End Function

        ''' <summary>
        ''' Cancels by throwing BW2CancelledException rather than by setting Cancel. The base check
        ''' runs only when every condition here passes.
        ''' </summary>
        Protected Overrides Sub OnCheckForSave(ByRef DontSave As Boolean, ByRef Cancel As Boolean)
            ' An interactive client is taken from the container and bound to this object, so the
            ' question below is asked on its behalf.
            Dim BWclient = ContainerFactory.GetItem(Of IInteractive)(Nothing)
            BWclient.Init(Me)

            ' The question is asked only for an object with a nonzero ID whose m_TrackReadsOld is
            ' set while TrackReads is now False. Choosing Cancel aborts the save.
            If ID <> 0 AndAlso m_TrackReadsOld AndAlso CType(Properties.Item("TrackReads").Value, Boolean) = False Then
                Dim result = BWclient.Ask(New AskInformationInfo(Of OkCancelResult)() With {.Message = "TrackReadsChangedQuestion", .Title = "TrackReads", .IsExclamation = True})

                If result = OkCancelResult.Cancel Then
                    Throw New BW2CancelledException("AbortSave", Nothing)
                End If

            End If

            ' Code and BusinessSolutionGUID must not be empty. A Nothing value is rejected too,
            ' because the Visual Basic string comparison treats Nothing as equal to an empty
            ' string.
            If CType(Properties.Item("Code").Value, String) = "" Then
                Throw New BW2CancelledException("CodeEmpty", Nothing)
            End If
            If CType(Properties.Item("BusinessSolutionGUID").Value, String) = "" Then
                Throw New BW2CancelledException("SolutionGuidEmpty", Nothing)
            End If
            MyBase.OnCheckForSave(DontSave, Cancel)
        End Sub
        ''' <summary>
        ''' Copies the solution GUID from Stream_BusinessSolution_Guid and serializes each in-memory
        ''' table into its item property, so the save writes the tables' current contents.
        ''' </summary>
        Protected Overrides Sub OnBeforeSave(ByRef cancel As Boolean)
            Properties.Item("BusinessSolutionGUID").Value = Properties.Item("Stream_BusinessSolution_Guid").Value
            Properties.Item("TableProperties").Value = SaveTable(m_tbProperties)
            Properties.Item("TableStreamProperties").Value = SaveTable(m_tbStreamProperties)
            ' A failure while serializing the calculated properties table is ignored and leaves
            ' TableCalculatedProperties unchanged.
            Try
                Properties.Item("TableCalculatedProperties").Value = SaveTable(m_tbCalculatedProperties)
            Catch
            End Try
            ' Before the actions table is serialized, the TGActions grid reorders its table by
            ' level and refreshes. Any error in that step is ignored.
            If Not Host Is Nothing Then
                Try
                    Dim TGActions = CType(Host.Control("TGActions"), Controls.TreeGrid)
                    TGActions.SetTableLevelOrder(True)
                    TGActions.Refresh()
                Catch
                End Try
            End If
            Properties.Item("TableActions").Value = SaveTable(m_tbActions)
            ' The actions XML is rebuilt only when m_ActionsChanged is set.
            If m_ActionsChanged = True Then
                UpdateActionsXML()
            End If

            If Not m_ID = 0 AndAlso Portal.ConfigurationInfo.BusinessObjectInfos.Exists(CType(Properties.Item("Item_ID").Value, Long)) Then
                Dim boi = Portal.ConfigurationInfo.BusinessObjectInfos.Item(CType(Properties.Item("Item_ID").Value, Long))
            End If
        End Sub

        ''' <summary>
        ''' Appends one row per database column in tb to DestTable, after DestTable's existing rows.
        ''' It can therefore fill an empty table or extend one that already has rows.
        ''' </summary>
        Private Sub AddTable(ByVal tb As Tools.Table, ByVal TableName As String, ByVal SortHint As String, ByVal DestTable As Tools.Table, ByVal AddDefault As Boolean)
            'Add Table is used in two contexts:
            'DestTable can be the properties of a BO or it can be a new table
            Dim counter As Integer
            Dim OldCountCount = 0
            If Not m_tbProperties Is Nothing Then
                OldCountCount = m_tbProperties.RowCount
            End If
            Dim NewTableRowCount As Integer
            NewTableRowCount = DestTable.RowCount

            ' MaxLength is added on demand because DestTable may not have that column.
            If DestTable.Columns("MaxLength") = False Then
                DestTable.Columns.Add("MaxLength", DataTypeEnum.tLong)
            End If

            DestTable.Rows.Add(tb.RowCount)

            For counter = 0 To tb.RowCount - 1
                DestTable.CurrentRowIndex = NewTableRowCount

                ' Positions within a table start at 1, so the first column of a table with prefix
                ' "004" gets SortHint "0040001".
                DestTable.Columns.Column("SortHint").Value = SortHint & Format(counter + 1, "0000")
                DestTable.Columns.Column("Table").Value = TableName
                DestTable.Columns.Column("PropertyName").Value = CType(tb.GetValue(counter, "COLUMN_NAME"), String).Trim()
                DestTable.Columns.Column("MaxLength").Value = CType(tb.GetValue(counter, "CHARACTER_MAXIMUM_LENGTH"), Integer)
                ' IS_NULLABLE is trimmed and matched without regard to case. Any value other than
                ' yes or no leaves AllowNull as it was.
                Select Case CType(tb.GetValue(counter, "IS_NULLABLE"), String).Trim.ToLower(Globalization.CultureInfo.InvariantCulture)
                    Case "yes"
                        DestTable.Columns.Column("AllowNull").Value = True
                    Case "no"
                        DestTable.Columns.Column("AllowNull").Value = False
                End Select
                DestTable.Columns.Column("DBDefault").Value = CType(tb.GetValue(counter, "COLUMN_DEFAULT"), String)
                DestTable.Columns.Column("SQLDatatype").Value = CType(tb.GetValue(counter, "DATA_TYPE"), String)

                NewTableRowCount += 1
            Next
            If NewTableRowCount < DestTable.RowCount Then
                DestTable.m_T.RowCount = NewTableRowCount
                DestTable.m_T.BaseRowCount = NewTableRowCount
            End If

        End Sub


        ''' <summary>
        ''' Splits ItemTables on semicolons, trims each entry and drops blank ones, so " Orders;
        ''' ;Lines;" gives {"Orders", "Lines"}. When no entry is left, an empty array is returned
        ''' rather than one holding a blank item.
        ''' </summary>
        Friend Function GetItemTables() As String()
            Dim SplitArray As String() = Split(CType(Properties.Item("ItemTables").Value, String), ";")
            Dim SplitArrayCount As Integer
            Dim SplitArrayNEW(SplitArray.GetUpperBound(0)) As String
            Dim SplitArrayNewCount As Integer
            For SplitArrayCount = 0 To SplitArray.GetUpperBound(0)
                If Not SplitArray(SplitArrayCount).Trim = "" Then
                    SplitArrayNEW(SplitArrayNewCount) = SplitArray(SplitArrayCount).Trim
                    SplitArrayNewCount += 1
                End If
            Next
            If SplitArrayNewCount = 0 Then
                Return New String() {}
            Else
                ' Shrinks the working array, which was sized for every split piece, to the entries
                ' actually kept.
                ReDim Preserve SplitArrayNEW(SplitArrayNewCount - 1)
                Return SplitArrayNEW
            End If

        End Function


        ''' <summary>
        ''' Pastes the first clipboard format found, checked in this order: property rows, layout,
        ''' browse layout, actions. When none is present, nothing happens.
        ''' </summary>
        <CallableAction(CallableActionMode.None)>
        Public Sub PasteAction()
            Dim data = Clipboard.GetDataObject
            Dim b() As Byte
            If data.GetDataPresent("BW2PropertyInfos", True) Then
                b = CType(data.GetData("BW2PropertyInfos", True), Byte())
                PasteProperties(b)
            ElseIf data.GetDataPresent("BW2Layout", True) Then
                b = CType(data.GetData("BW2Layout", True), Byte())
                PasteLayout(b)
            ElseIf data.GetDataPresent("BW2BrowseLayout", True) Then
                b = CType(data.GetData("BW2BrowseLayout", True), Byte())
                PasteBrowseLayout(b)
            ElseIf data.GetDataPresent("BW2ActionInfos", True) Then
                b = CType(data.GetData("BW2ActionInfos", True), Byte())
                PasteActions(b)
            End If
        End Sub


        ''' <summary>
        ''' Puts the whole property table on the clipboard in the format PasteProperties reads.
        ''' Passing True keeps the data on the clipboard after the application exits.
        ''' </summary>
        <CallableAction(CallableActionMode.None)>
        Public Sub CopyPropertiesAction()
            Dim b() As Byte

            b = m_tbProperties.GetBytes

            Clipboard.SetDataObject(New DataObject("BW2PropertyInfos", b), True)
        End Sub



        ''' <summary>
        ''' After the user confirms, overwrites matching rows of m_tbProperties with the pasted
        ''' values. A pasted row updates every row with the same PropertyName and Table. Pasted rows
        ''' without a match are ignored, so pasting never adds properties.
        ''' </summary>
        Private Sub PasteProperties(ByVal b() As Byte)
            Dim dic As Hashtable

            dic = New Hashtable
            ' The object's caption is passed into the confirmation message. Declining ends the
            ' paste with no change.
            dic.Add("BusinessObject", Portal.ConfigurationInfo.BusinessObjectInfos(ID).CurrentCaption)
            If ActionCallerInfo.IsToInvokeMsgBox("BW2PasteProperties", "Paste",
                        Forms.MessageBoxStyle.Exclamation, dic) = False Then
                Exit Sub
            End If
            Dim tb = New Tools.Table
            tb.SetBytes(b)
            UpdateTable()
            Dim PropertyName As String
            Dim Table As String
            For counterProperty As Integer = 0 To tb.RowCount - 1
                PropertyName = CType(tb.GetValue(counterProperty, "PropertyName"), String)
                Table = CType(tb.GetValue(counterProperty, "Table"), String)
                For counter As Integer = 0 To m_tbProperties.RowCount - 1
                    If CType(m_tbProperties.GetValue(counter, "PropertyName"), String) = PropertyName Then
                        If CType(m_tbProperties.GetValue(counter, "Table"), String) = Table Then
                            'We have a property with same name and same table
                            For Column As Integer = 0 To tb.Columns.Count - 1
                                ' A pasted column missing here is added with the pasted data type
                                ' before its value is written, so no pasted column is lost.
                                If m_tbProperties.Columns(tb.Columns.Column(Column).Name) = False Then
                                    m_tbProperties.Columns.Add(tb.Columns.Column(Column).Name, tb.Columns.Column(Column).DataType)
                                End If
                                m_tbProperties.SetValue(counter, tb.Columns.Column(Column).Name, tb.GetValue(counterProperty, Column))
                            Next
                        End If
                    End If
                Next
            Next
            UpdateTable()
        End Sub

        ''' <summary>
        ''' Builds a table with the grid's columns that holds the selected rows plus the current
        ''' row. It goes on the clipboard in the same format as CopyPropertiesAction, so
        ''' PasteProperties accepts either.
        ''' </summary>
        Private Sub CopySelectedProperties()
            Dim TG = CType(Host.Control("TGProperties"), Controls.TreeGrid)
            Dim tbCopy = New Tools.Table
            Dim c, r As Integer
            Dim tb = TG.InnerTable
            For c = 0 To tb.Columns.Count - 1
                Dim col = tb.Columns.Column(c)
                tbCopy.Columns.Add(col.Name, col.DataType)
            Next
            For r = 0 To tb.RowCount - 1
                ' The current row is copied even when not selected, and only once when it is
                ' selected as well.
                If tb.Rows.Selected(r) OrElse r = tb.CurrentRowIndex Then
                    Dim newRowIndex = tbCopy.RowCount
                    tbCopy.Rows.Add(1)
                    For c = 0 To tb.Columns.Count - 1
                        tbCopy.SetValue(newRowIndex, c, tb.GetValue(r, c))
                    Next
                End If
            Next
            tb = Nothing
            Dim b() As Byte = tbCopy.GetBytes
            Clipboard.SetDataObject(New DataObject("BW2PropertyInfos", b), True)
        End Sub


        ''' <summary>
        ''' Builds a PropertyInfo from the row whose PropertyName equals name. It throws
        ''' ArgumentException when no row is found or when the found row's name differs in any way,
        ''' including case, because String.Equals compares ordinally here.
        ''' </summary>
        Public Function GetPropertyByName(name As String) As IUpdatablePropertyInfo
            Dim rowIndex = m_tbProperties.GetRowIndex(name, "PropertyName")
            If rowIndex < 0 OrElse Not String.Equals(m_tbProperties.GetValueAsString(rowIndex, "PropertyName"), name) Then
                Throw New ArgumentException(String.Format("Property with name [{0}] is not found", name))
            End If
            Dim datatype As BusinessProperty.BusinessPropertyDataTypeEnum
            ' The data type comes from a Datatype column when there is one, otherwise it is
            ' derived from SQLDatatype. An integer column whose name ends in _id, in any case,
            ' becomes tID, so Customer_ID maps to tID while Quantity stays tInteger. With neither
            ' column the method throws.
            If m_tbProperties.Columns("Datatype") Then
                datatype = CType(m_tbProperties.GetValue(rowIndex, "Datatype"), BusinessProperty.BusinessPropertyDataTypeEnum)
            ElseIf m_tbProperties.Columns("SQLDatatype") Then
                datatype = PropertyInfos.GetPropertyDatatype(m_tbProperties.GetValueAsString(rowIndex, "SQLDatatype"))
                If datatype = BusinessProperty.BusinessPropertyDataTypeEnum.tInteger AndAlso name.EndsWith("_id", StringComparison.InvariantCultureIgnoreCase) Then
                    datatype = BusinessProperty.BusinessPropertyDataTypeEnum.tID
                End If
            Else
                Throw New InvalidOperationException(String.Format("Cannot determine data type for property {0}", name))
            End If
            Return New PropertyInfo With {
                .m_Name = name,
                .m_DataType = datatype,
                .m_ContentType = CType(m_tbProperties.GetValueAsInt32(rowIndex, "ContentType"), PropertyInfo.ContentType),
                .m_Default = m_tbProperties.GetValueAsString(rowIndex, "Default"),
                .m_Min = m_tbProperties.GetValueAsString(rowIndex, "Min"),
                .m_Max = m_tbProperties.GetValueAsString(rowIndex, "Max"),
                .m_RequiresValue = m_tbProperties.GetValueAsBoolean(rowIndex, "RequiresValue"),
                .m_BrowseGUID = m_tbProperties.GetValueAsString(rowIndex, "BrowseGUID"),
                .m_ValidationRuleSQL = m_tbProperties.GetValueAsString(rowIndex, "ValidationRuleSQL"),
                .m_AutoNumber = CType(m_tbProperties.GetValue(rowIndex, "AutoNumber"), PropertyInfo.AutoNumberType),
                .m_AutoNumberKey = m_tbProperties.GetValueAsString(rowIndex, "AutoNumberKey"),
                .m_ValidationRuleRecommendedSQL = m_tbProperties.GetValueAsString(rowIndex, "ValidationRuleRecommendedSQL")
            }
        End Function

        ''' <summary>
        ''' Uses the same lookup as GetPropertyByName, but the name check ignores case, so it can
        ''' return True for a name GetPropertyByName would reject on case alone. A null or empty
        ''' name throws ArgumentException.
        ''' </summary>
        Public Function PropertyExists(name As String) As Boolean
            If String.IsNullOrEmpty(name) Then
                Throw New ArgumentException("name")
            End If
            Dim rowIndex = m_tbProperties.GetRowIndex(name, "PropertyName")
            Return rowIndex >= 0 AndAlso String.Equals(m_tbProperties.GetValueAsString(rowIndex, "PropertyName"), name, StringComparison.InvariantCultureIgnoreCase)
        End Function

    End Class
End Namespace
