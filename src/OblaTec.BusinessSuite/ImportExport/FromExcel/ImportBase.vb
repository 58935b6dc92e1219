Imports OblaTec.BW2Browser
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Database
Imports OblaTec.BW2Browser.Infos
Imports OblaTec.BW2Browser.Tools
Imports Nortavex
Imports Nortavex.Business.CRM.Documents
Imports OblaTec.BW2Browser.Tools.Compression
Imports System.ComponentModel

Namespace ImportExport.FromExcel

    ''' <summary>
    ''' Imports the rows of an Excel sheet as items of one business object. OnImport resolves the
    ''' sheet columns to properties with GetProperties and collects the rows with GetItems. It then
    ''' hands the rows to ImportItems, which creates, opens or skips an item for each row according
    ''' to ImportOption. SetValues and SetProperty convert each cell by the property's data type,
    ''' and each item is saved into the DBScript. The created, updated and ignored counters feed the
    ''' summary in OnAfterImport. The Overridable On... methods are hooks that derived imports use
    ''' to cancel or extend single steps.
    ''' </summary>
    Public Class ImportBase
        Inherits Tools.OfficeIntegration.Excel.Import

        ''' <summary>
        ''' When empty, OnAfterImport shows a summary message box. When set, OnWriteLogFile writes a
        ''' log file under this name instead, and no message box appears.
        ''' </summary>
        Private m_LogName As String = ""

        ''' <summary>
        ''' Decides how a row relates to an item already found through UpdateColumnName.
        ''' CreateAlways creates a new item for every row. IgnoreExistingData creates items only for
        ''' unmatched rows and counts matched rows as ignored. OverrideExistingData opens matched
        ''' items for writing and creates the rest. OverrideOnlyExistingData updates only matched
        ''' items, and ImportItems counts unmatched rows as ignored.
        ''' </summary>
        Public Enum ImportOptionEnum
            CreateAlways
            IgnoreExistingData
            OverrideExistingData
            OverrideOnlyExistingData
        End Enum

        Protected m_BItem As BusinessObjects.BusinessItem
        Protected m_BOGUID As String = ""
        Protected m_BOInfo As BusinessObjectInfo = Nothing
        ''' <summary>
        ''' Sheet row being processed. OnImport sets it to StartDataRowIndex, GetItems moves it and
        ''' then restores it, and ImportItems sets it from each row key. When an import fails,
        ''' OnImport reports its value as the row number.
        ''' </summary>
        Protected m_ExcelDataRowIndex As Integer = 1
        ''' <summary>
        ''' When set, GetItems stops at the first row whose cell in this column is empty. SetValues
        ''' then fills this property from the value GetItems stored, without reading the cell again.
        ''' </summary>
        Protected m_KeyColumnName As String = ""
        Protected m_AdditionalProperties As Hashtable
        ''' <summary>
        ''' Maps a sheet column index to the PropertyInfo that receives that column's cells.
        ''' GetProperties fills it in OnImport.
        ''' </summary>
        Protected m_Properties As Hashtable
        ''' <summary>
        ''' When True, SetProperty writes conversion and lookup errors to the trace instead of
        ''' throwing, so the row is still imported.
        ''' </summary>
        Protected m_IgnoreErrors As Boolean = False
        ''' <summary>
        ''' Passed to SetItemByCache when an ID column is resolved from text.
        ''' </summary>
        Protected m_FindIDMatchExact As Boolean = False
        Private m_UpdateColumnName As String = ""
        ''' <summary>
        ''' Holds the ID column and the update column of every existing row in the target table.
        ''' OnImport loads it once, and FindExistingItemID searches it for each row.
        ''' </summary>
        Private m_ExistingItemsTable As Tools.Table = Nothing
        Private m_ImportOption As ImportOptionEnum = ImportOptionEnum.CreateAlways
        Private m_ImportName As String = ""
        ''' <summary>
        ''' The summary in OnAfterImport reports these three counters.
        ''' </summary>
        Protected m_CreatedItems As Integer = 0
        Protected m_UpdatedItems As Integer = 0
        Protected m_IgnoredItems As Integer = 0

        ''' <summary>
        ''' Stored lower-cased with the invariant culture, so each lookup in Columns uses the
        ''' lower-case name.
        ''' </summary>
        Protected Property UpdateColumnName As String
            Get
                Return m_UpdateColumnName
            End Get
            Set(ByVal value As String)
                m_UpdateColumnName = value.ToLower(Globalization.CultureInfo.InvariantCulture)
            End Set
        End Property

        ''' <summary>
        ''' Resolves the BusinessObjectInfo at once, so BOGUID has to name a configured business
        ''' object.
        ''' </summary>
        Public Sub New(ByVal BItem As BW2Browser.BusinessObjects.BusinessItem, ByVal BOGUID As String, Optional ByVal KeyColumnName As String = "", Optional ByVal AdditionalProperties As Hashtable = Nothing)
            MyBase.New(BItem)
            m_BItem = BItem
            m_BOGUID = BOGUID
            m_BOInfo = m_BItem.Portal.ConfigurationInfo.BusinessObjectInfos.Item(m_BOGUID)
            m_KeyColumnName = KeyColumnName
            m_AdditionalProperties = AdditionalProperties
        End Sub

        ''' <summary>
        ''' Leaves the business object unset. Initialize has to run before an import reads m_BOInfo.
        ''' </summary>
        Public Sub New(ByVal BItem As BW2Browser.BusinessObjects.BusinessItem)
            MyBase.New(BItem)
            m_BItem = BItem
        End Sub

        ''' <summary>
        ''' Sets the target business object for an instance built with the single-argument
        ''' constructor.
        ''' </summary>
        Public Sub Initialize(ByVal BOGUID As String)
            m_BOGUID = BOGUID
            m_BOInfo = m_BItem.Portal.ConfigurationInfo.BusinessObjectInfos.Item(m_BOGUID)
        End Sub

        ''' <summary>
        ''' Any option other than CreateAlways matches rows to existing items, so the update column
        ''' has to be in the sheet. CheckRequiredColumnsAvailable then checks the same Message,
        ''' after this step has set it.
        ''' </summary>
        Protected Overrides Sub OnCheckColumnsAvailable(ByRef Message As String)
            MyBase.OnCheckColumnsAvailable(Message)

            If m_ImportOption <> ImportOptionEnum.CreateAlways AndAlso Me.Columns.ContainsKey(UpdateColumnName) = False Then
                Message = m_BItem.GetCaptionByKey("UpdateColumnNotFoundInFile")
                Message = Replace(Message, "[{UpdateColumnName}]", UpdateColumnName, 1, -1, CompareMethod.Text)
            End If

            CheckRequiredColumnsAvailable(m_BOGUID, Message)
        End Sub

        ''' <summary>
        ''' Steps run in a fixed order: load existing items, resolve properties, collect rows,
        ''' import. A failure at any step is rethrown as a new exception that keeps only the
        ''' message, with the row number placed in front.
        ''' </summary>
        Protected Overrides Sub OnImport(ByVal DBS As DBScript)
            Dim ErrorStartImportLine As String = BusinessItem.GetCaptionByKey("ActionFailed")
            Dim AtRow As String = BusinessItem.GetCaptionByKey("AtExcelRow")

            ' GetItems starts reading from this index.
            m_ExcelDataRowIndex = StartDataRowIndex

            Try
                Me.BusinessItem.Application.StatusProgressText = BusinessItem.GetCaptionByKey(ImportName)

                ' The existing items are queried only when rows can match existing data and the
                ' update column is really in the sheet. Otherwise m_ExistingItemsTable stays
                ' Nothing and every row counts as new.
                If m_ImportOption <> ImportOptionEnum.CreateAlways AndAlso
                   UpdateColumnName <> "" AndAlso
                   Me.Columns.ContainsKey(UpdateColumnName) Then
                    ' The table is found from the column name. The ID column is selected first
                    ' because FindExistingItemID reads the ID from column 0.
                    Dim tblName As String = BusinessItem.Portal.ConfigurationInfo.GetTableByColumn(UpdateColumnName)
                    Dim tbl As Infos.DatabaseTableInfo = BusinessItem.Portal.ConfigurationInfo.GetTableInfo(tblName)
                    Dim sql As String = "SELECT " & tbl.IDColumn & ", " & UpdateColumnName & " FROM " & tblName

                    m_ExistingItemsTable = m_BItem.Portal.GetTable(sql)
                End If

                m_Properties = GetProperties(m_BOInfo)

                ' A sheet with no column that matches a property of the business object stops the
                ' import before any row.
                If m_Properties.Count <= 0 Then Throw New Exception(BusinessItem.GetCaptionByKey("ExcelErrorNoColumns"))

                Dim sl As SortedList = GetItems()

                ' GetItems returns nothing when the first data row is empty or has an empty key
                ' cell.
                If sl.Count <= 0 Then Throw New Exception(BusinessItem.GetCaptionByKey("ExcelErrorNoData"))

                ImportItems(DBS, sl)
            Catch ex As Exception
                Dim Msg As String = ""

                ' For example, a failure at row 7 gives the AtExcelRow caption with 7 in place of
                ' [{RowIndex}], followed by the original message. Both parts start with a space.
                If m_ExcelDataRowIndex <> -1 Then Msg &= " " & Replace(AtRow, "[{RowIndex}]", CStr(m_ExcelDataRowIndex), 1, -1, CompareMethod.Text)
                Msg &= " " & ex.Message

                Throw New Exception(Msg)
            End Try
        End Sub

        ''' <summary>
        ''' The counters are read here, so they hold the totals of the whole run.
        ''' </summary>
        Protected Overrides Sub OnAfterImport(ByVal DBS As DBScript, ByVal RS As ResultSet)
            MyBase.OnAfterImport(DBS, RS)

            If m_LogName = "" Then
                Dim Msg As String = m_BItem.GetCaptionByKey("ImportSuccessInfo")
                Msg = Replace(Msg, "[{CreatedItems}]", CStr(m_CreatedItems), 1, -1, CompareMethod.Text)
                Msg = Replace(Msg, "[{UpdatedItems}]", CStr(m_UpdatedItems), 1, -1, CompareMethod.Text)
                Msg = Replace(Msg, "[{IgnoredItems}]", CStr(m_IgnoredItems), 1, -1, CompareMethod.Text)

                m_BItem.MsgBox(Msg, "Prime", BW2Browser.Forms.MessageBoxStyle.Information, BW2Browser.Forms.MessageBoxButtonStyle.OKOnly, Nothing, "")
            End If
        End Sub

        ''' <summary>
        ''' Setting Cancel to True skips both the built-in conversion and OnAfterSetProperty for
        ''' this property.
        ''' </summary>
        Protected Overridable Sub OnSetProperty(ByVal ToBItem As BusinessObjects.BusinessItem, ByVal Prop As PropertyInfo, ByVal Value As String, ByRef Cancel As Boolean)
            'Nothing to do
        End Sub

        Protected Overridable Sub OnAfterSetProperty(ByVal ToBItem As BW2Browser.BusinessObjects.BusinessItem, ByVal Prop As PropertyInfo)
            'Nothing to do
        End Sub

        ''' <summary>
        ''' Converts one trimmed cell text into the property's data type. An empty text leaves date
        ''' and ID properties unchanged, but sets numbers to zero and booleans to False.
        ''' </summary>
        Protected Overridable Sub SetProperty(ByVal ToBItem As BW2Browser.BusinessObjects.BusinessItem, ByVal Prop As PropertyInfo, ByVal Value As String)
            Dim ErrMsg As String

            Try
                Dim Cancel As Boolean = False

                OnSetProperty(ToBItem, Prop, Value, Cancel)

                If Cancel = False Then
                    Select Case Prop.DataType
                        Case BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean
                            ' A nonzero number gives True. Otherwise only "true" or "yes", in any
                            ' case, give True. For example, "2" gives True, while "No" and "" give
                            ' False.
                            If IsNumeric(Value) Then
                                ToBItem.Properties.Item(Prop.Name).ManagedValue = CInt(Value) <> 0
                            Else
                                If Value.ToLower(Globalization.CultureInfo.InvariantCulture) = "true" OrElse Value.ToLower(Globalization.CultureInfo.InvariantCulture) = "yes" Then
                                    ToBItem.Properties.Item(Prop.Name).ManagedValue = True
                                Else
                                    ToBItem.Properties.Item(Prop.Name).ManagedValue = False
                                End If
                            End If
                        Case BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tDate
                            ' A numeric text is read as a tick count. Any other text is tried
                            ' first in the fixed invariant format and then with the current
                            ' culture's rules, which accept slash dates.
                            If Value <> "" AndAlso Value <> "0" Then
                                If IsNumeric(Value) Then
                                    ToBItem.Properties.Item(Prop.Name).ManagedValue = New Date(CLng(Value))
                                Else
                                    Try
                                        ToBItem.Properties.Item(Prop.Name).ManagedValue = Date.ParseExact(Value, "yyyy-MM-dd HH:mm:ss", Globalization.CultureInfo.InvariantCulture)
                                    Catch
                                        'wenn Datum aus Excel mit Slash importiert wird
                                        ToBItem.Properties.Item(Prop.Name).ManagedValue = Date.Parse(Value, Globalization.CultureInfo.CurrentCulture)
                                    End Try
                                End If
                            End If

                        Case BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tID
                            ' Without a BrowseGUID the text is stored as the ID. With one, the
                            ' text is looked up in the cache by its Short display text and then by
                            ' its Medium text. A value still 0 after both lookups means nothing
                            ' matched.
                            If Value <> "" Then
                                If Prop.BrowseGUID = "" Then
                                    ToBItem.Properties.Item(Prop.Name).ManagedValue = Value
                                Else
                                    CType(ToBItem, BusinessSuiteBase).SetItemByCache(ToBItem.Properties.Item(Prop.Name), Value, "Short", m_FindIDMatchExact)

                                    If CLng(ToBItem.Properties.Item(Prop.Name).Value) = 0 AndAlso Value <> "" Then
                                        CType(ToBItem, BusinessSuiteBase).SetItemByCache(ToBItem.Properties.Item(Prop.Name), Value, "Medium", m_FindIDMatchExact)

                                        If CLng(ToBItem.Properties.Item(Prop.Name).Value) = 0 AndAlso Value <> "" Then
                                            ErrMsg = ToBItem.GetCaptionByKey("ExcelIDNotFound")
                                            ErrMsg = Replace(ErrMsg, "[{ColumnName}]", Prop.Name, 1, -1, CompareMethod.Text)
                                            ErrMsg = Replace(ErrMsg, "[{Value}]", Value, 1, -1, CompareMethod.Text)

                                            ' With m_IgnoreErrors the unresolved ID is only
                                            ' logged, and the property keeps the 0 that the
                                            ' lookups left.
                                            If m_IgnoreErrors Then
                                                m_BItem.Portal.Trace.Log(ErrMsg, m_BItem)
                                            Else
                                                Throw New Exception(ErrMsg)
                                            End If
                                        End If
                                    End If
                                End If
                            End If

                        Case BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tDecimal
                            ' A blank or all-space text gives 0. Any other text is converted with
                            ' CDec, which follows the current culture's number format.
                            If Value <> "" AndAlso Trim(Value) <> "" Then
                                ToBItem.Properties.Item(Prop.Name).ManagedValue = CDec(Value)
                            Else
                                ToBItem.Properties.Item(Prop.Name).ManagedValue = 0D
                            End If

                        Case BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tInteger
                            ' A blank text gives zero. Any other text has to convert with CLng, or
                            ' the conversion error goes to the Catch below.
                            If Value <> "" AndAlso Trim(Value) <> "" Then
                                ToBItem.Properties.Item(Prop.Name).ManagedValue = CLng(Value)
                            Else
                                ToBItem.Properties.Item(Prop.Name).ManagedValue = 0D
                            End If

                        Case BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tString,
                             BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tString
                            ' SetValues has already trimmed the text, and it is stored unchanged.
                            ToBItem.Properties.Item(Prop.Name).ManagedValue = Value

                        Case Else
                            ' No conversion exists for this data type. The error names the column
                            ' and the type.
                            ErrMsg = ToBItem.GetCaptionByKey("ExcelErrorDatatypeNotSupported")
                            ErrMsg = Replace(ErrMsg, "[{ColumnName}]", Prop.Name, 1, -1, CompareMethod.Text)
                            ErrMsg = Replace(ErrMsg, "[{datatype}]", Prop.DataType.ToString, 1, -1, CompareMethod.Text)

                            If m_IgnoreErrors Then
                                m_BItem.Portal.Trace.Log(ErrMsg, m_BItem)
                            Else
                                Throw New Exception(ErrMsg)
                            End If
                    End Select

                    OnAfterSetProperty(ToBItem, Prop)
                End If
            Catch ex As Exception
                If m_IgnoreErrors Then
                    m_BItem.Portal.Trace.Log(ex.Message, m_BItem)
                Else
                    Throw
                End If
            End Try
        End Sub

        ''' <summary>
        ''' Setting Cancel to True skips the row. ImportItems still advances the row index and
        ''' reports progress for it.
        ''' </summary>
        Protected Overridable Sub OnBeforeImportItem(ByVal DBS As DBScript, ByRef Cancel As Boolean)
            'Nothing to do
        End Sub

        ''' <summary>
        ''' Runs before the cell values are set, so the values from the sheet can overwrite what
        ''' this hook assigns.
        ''' </summary>
        Protected Overridable Sub OnImportItem(ByVal DBS As DBScript, ByVal BItem As BW2Browser.BusinessObjects.BusinessItem)
            'Nothing to do
        End Sub

        ''' <summary>
        ''' Runs after the item has been written to the DBScript.
        ''' </summary>
        Protected Overridable Sub OnAfterSaveItem(ByVal DBS As DBScript, ByVal BItem As BW2Browser.BusinessObjects.BusinessItem)
            'Nothing to do
        End Sub

        Protected Overridable Sub ImportItems(ByVal DBS As DBScript, ByVal Items As SortedList)
            ' The timeout grows with the row count. For example, 50 rows give 15000 and 200 rows
            ' give 60000.
            DBS.Timeout = 30000 * (Items.Count / 100)

            For i As Integer = 0 To Items.Count - 1
                ' The SortedList key is the sheet row number. Its value is the key column's text,
                ' or "" when no key column is set.
                m_ExcelDataRowIndex = CInt(Items.GetKey(i))
                Dim DefaultKeyValue As String = CStr(Items.GetByIndex(i))
                Dim Cancel As Boolean = False

                OnBeforeImportItem(DBS, Cancel)

                If Cancel = False Then
                    ' FindExistingItemID returns Nothing when no row matches, and CLng turns that
                    ' into 0, so the row counts as new.
                    Dim ID As Long = CLng(FindExistingItemID())
                    Dim BItem As BusinessItem = Nothing

                    Try
                        If ID = 0 OrElse m_ImportOption = ImportOptionEnum.CreateAlways Then
                            If m_ImportOption <> ImportOptionEnum.OverrideOnlyExistingData Then
                                BItem = m_BItem.CreateItem(m_BOGUID, True)

                                m_CreatedItems += 1
                            Else
                                m_IgnoredItems += 1
                            End If
                        Else
                            If m_ImportOption = ImportOptionEnum.OverrideExistingData OrElse m_ImportOption = ImportOptionEnum.OverrideOnlyExistingData Then
                                BItem = m_BItem.OpenItem(ID, BusinessObjects.BusinessItem.OpenStyle.OpenForWrite, Nothing)

                                m_UpdatedItems += 1
                            Else
                                m_IgnoredItems += 1
                            End If
                        End If

                        If BItem IsNot Nothing Then
                            OnImportItem(DBS, BItem)

                            ' The additional values are set after the sheet values, so a property
                            ' given in both takes the additional value.
                            SetValues(BItem, m_Properties, DefaultKeyValue)
                            SetAdditionalValues(BItem)
                            BItem.SaveAndCloseToDBScript(DBS, False)

                            OnAfterSaveItem(DBS, BItem)
                        End If

                    Catch ex As Exception
                        Throw
                    Finally
                        ' Finally closes the item even when setting or saving throws, so no opened
                        ' item is left behind.
                        If BItem IsNot Nothing Then
                            BItem.Close()
                            BItem = Nothing
                        End If
                    End Try
                End If

                ' The next iteration sets the index again from its key. After the last row it
                ' points one row past the data.
                m_ExcelDataRowIndex += 1

                ' Progress runs from 20 to 100. For example, 5 rows report 36, 52, 68, 84 and 100.
                Dim Percentage As Integer = (CDbl(i + 1) / CDbl(Items.Count) * 80) + 20

                BusinessItem.UpdateProgressBar(Percentage, ImportName)
            Next
        End Sub

        ''' <summary>
        ''' Walks the column-to-property map and sets each property from the current row. Hashtable
        ''' order is unspecified, so no property can rely on another one being set first. Every
        ''' value is trimmed, and a missing cell becomes "".
        ''' </summary>
        Protected Sub SetValues(ByVal BItem As BW2Browser.BusinessObjects.BusinessItem, ByVal Properties As Hashtable, Optional ByVal KeyValue As String = "")
            Dim ColumnKeysEnum As Collections.IEnumerator = Properties.Keys.GetEnumerator

            Do While ColumnKeysEnum.MoveNext
                Dim PropInfo As PropertyInfo = Properties.Item(ColumnKeysEnum.Current)
                Dim Value As String = KeyValue

                ' When no key column is set, every property reads its own cell.
                If m_KeyColumnName = "" OrElse PropInfo.Name <> m_KeyColumnName Then
                    Value = GetValue(m_ExcelDataRowIndex, CInt(ColumnKeysEnum.Current))
                End If

                If Value Is Nothing Then Value = ""

                SetProperty(BItem, PropInfo, Trim(Value))
            Loop
        End Sub

        ''' <summary>
        ''' The keys are looked up as property names of the main business object, and the values go
        ''' through SetProperty like sheet cells.
        ''' </summary>
        Protected Sub SetAdditionalValues(ByVal BItem As BW2Browser.BusinessObjects.BusinessItem)
            If m_AdditionalProperties IsNot Nothing Then
                Dim ColumnKeysEnum As Collections.IEnumerator = m_AdditionalProperties.Keys.GetEnumerator

                Do While ColumnKeysEnum.MoveNext
                    SetProperty(BItem, m_BOInfo.PropertyInfos.Item(CStr(ColumnKeysEnum.Current)), CStr(m_AdditionalProperties.Item(ColumnKeysEnum.Current)))
                Loop
            End If
        End Sub

        ''' <summary>
        ''' Setting Cancel to True leaves the column out of the map, so its cells are never
        ''' imported.
        ''' </summary>
        Protected Overridable Sub OnValidateProperty(ByVal Prop As PropertyInfo, ByRef Cancel As Boolean)
            'Nothing to do
        End Sub

        ''' <summary>
        ''' Maps a column index to a PropertyInfo for each sheet column whose name matches a
        ''' property of BOInfo. Other columns are ignored. SetProperty resolves browse properties
        ''' through the cache, so each one has to have cached entries. For a group, the members'
        ''' cached properties are joined. An empty result throws ErrorIDNotCached.
        ''' </summary>
        Protected Overridable Function GetProperties(ByVal BOInfo As Infos.BusinessObjectInfo) As Hashtable
            Dim Properties As New Hashtable
            Dim ColumnKeysEnum As Collections.IEnumerator = Me.Columns.Keys.GetEnumerator
            Dim ColumnName As String

            Do While ColumnKeysEnum.MoveNext
                ColumnName = ColumnKeysEnum.Current
                Dim ColumnIndex As Integer = CInt(Me.Columns.Item(ColumnKeysEnum.Current))

                'Wenn Properties in Entpdefinition enthalten macht er weiter mit Properties, ansonsten dd_tables
                If BOInfo.PropertyInfos.KeyExists(ColumnName) Then
                    Dim PropInfo As PropertyInfo = BOInfo.PropertyInfos.Item(ColumnName)
                    Dim Cancel As Boolean = False

                    OnValidateProperty(PropInfo, Cancel)

                    If Cancel = False Then
                        If PropInfo.BrowseGUID = "" Then
                            Properties.Add(ColumnIndex, PropInfo)
                        Else
                            Dim AllIDs As String = ""

                            If m_BItem.Portal.ConfigurationInfo.BusinessObjectGroupInfos.Exists(PropInfo.BrowseGUID) Then
                                Dim MembersGUID() As String = Split(m_BItem.Portal.ConfigurationInfo.BusinessObjectGroupInfos.Item(PropInfo.BrowseGUID).MembersGUID, ",")
                                For j As Integer = 0 To MembersGUID.GetUpperBound(0)
                                    AllIDs &= m_BItem.Portal.ConfigurationInfo.BusinessObjectInfos.Item(MembersGUID(j)).CachedProperties
                                Next
                            ElseIf m_BItem.Portal.ConfigurationInfo.BusinessObjectInfos.Exists(PropInfo.BrowseGUID) Then
                                AllIDs = m_BItem.Portal.ConfigurationInfo.BusinessObjectInfos.Item(PropInfo.BrowseGUID).CachedProperties
                            End If
                            If AllIDs <> "" Then
                                Properties.Add(ColumnIndex, PropInfo)
                            Else
                                Throw New Exception(Replace(BusinessItem.GetCaptionByKey("ErrorIDNotCached"), "[{ColumnName}]", PropInfo.Name, 1, -1, CompareMethod.Text))
                            End If
                        End If
                    End If
                End If
            Loop

            Return Properties
        End Function

        ''' <summary>
        ''' Collects the data rows from the current index. With a key column, reading stops at the
        ''' first empty key cell. Without one, it stops at the first row with no value at all. For
        ''' example, data in rows 2 to 4 and an empty row 5 give the keys 2, 3 and 4.
        ''' </summary>
        Protected Overridable Function GetItems() As SortedList
            Dim Items As New SortedList
            Dim InitExcelDataRowIndex As Integer = m_ExcelDataRowIndex

            If m_KeyColumnName <> "" Then
                Dim Value As String = GetValue(m_ExcelDataRowIndex, m_KeyColumnName)

                Do While Value <> ""
                    Items.Add(m_ExcelDataRowIndex, Value)
                    m_ExcelDataRowIndex += 1
                    Value = GetValue(m_ExcelDataRowIndex, m_KeyColumnName)
                Loop
            Else
                'Leere Zeile unter dem Header darf keine Zeile sein
                Dim RowData As Array = Sheet.InnerSheet.Cells(m_ExcelDataRowIndex, 1).EntireRow.Value
                Dim FoundValue As Boolean = False

                ' The row array from Excel is two-dimensional and starts at 1, so cells are read
                ' as (1, i).
                For i As Integer = 1 To RowData.Length
                    If RowData.GetValue(1, i) IsNot Nothing Then
                        FoundValue = True
                        Exit For
                    End If
                Next

                Do While FoundValue
                    Items.Add(m_ExcelDataRowIndex, "")
                    m_ExcelDataRowIndex += 1

                    RowData = Sheet.InnerSheet.Cells(m_ExcelDataRowIndex, 1).EntireRow.Value
                    FoundValue = False

                    For i As Integer = 1 To RowData.Length
                        If RowData.GetValue(1, i) IsNot Nothing Then
                            FoundValue = True
                            Exit For
                        End If
                    Next
                Loop
            End If

            ' The row index goes back to where collecting started, so it does not point past the
            ' last row when the import begins.
            m_ExcelDataRowIndex = InitExcelDataRowIndex

            Return Items
        End Function

        ''' <summary>
        ''' A non-empty name switches from the summary message box to a stored log file.
        ''' </summary>
        Public Property LogFileName As String
            Get
                Return m_LogName
            End Get
            Set(ByVal value As String)
                m_LogName = value
            End Set
        End Property

        ''' <summary>
        ''' Saves the log as an Excel file in the portal's temp path and stores it as a document
        ''' item in the same DBScript. The document is also linked to the dimension whose code is
        ''' ImportLog, and a failed link is only traced. The file name is "Log_", then the log name,
        ''' then a timestamp in yyyyMMdd_HHmmss.
        ''' </summary>
        Protected Overrides Sub OnWriteLogFile(ByVal DBS As DBScript)
            If m_LogName <> "" Then
                MyBase.OnWriteLogFile(DBS)

                Dim FilePath As String = BusinessItem.Portal.TempPath

                BW2Global.FileTools.AssertPathExists(FilePath, False)

                ' Document_Name holds the name without its extension, which Document_Type takes
                ' from the file.
                Dim FileName As String = "Log_" & m_LogName & "_" & Format(Date.Now, "yyyyMMdd_HHmmss")
                Dim FileExt As String = ".xls"

                Log.SaveAs = BW2Browser.Tools.Log.SaveType.Excel

                Log.WriteFile(FilePath & FileName & FileExt)

                Dim FI As New IO.FileInfo(FilePath & FileName & FileExt)
                Dim Doc As Documents.DocumentBase = CType(BusinessItem.Portal.CreateItem("d7cd96a8-bd8c-484f-a0ea-35bd005f9ab8", True), Documents.DocumentBase)

                Doc.Properties.Item("Document_Personnel_ID").Value = BusinessItem.Portal.User.ID
                Doc.Properties.Item("Document_Private_Dimension_ID").Value = BusinessItem.Portal.GetItemIDbyGUID("02a9ff71-9dc4-429b-a899-a9bb69e2b77e")
                Doc.Properties.Item("Document_Name").Value = FileName
                Doc.Properties.Item("Document_Type").Value = FI.Extension
                Doc.Properties.Item("Document_IsAttachment").Value = False
                Doc.Properties.Item("Document_Size").Value = FI.Length

                Doc.SetDocument(FilePath & FileName & FileExt)

                Doc.SaveAndCloseToDBScript(DBS, False)

                Try
                    Dim tempId As Long = CLng(BusinessItem.Portal.GetSQLValue("SELECT TOP 1 Dimension_ID FROM terpDimensions WHERE Dimension_Code='ImportLog'"))
                    ContainerFactory.GetItem(Of IDocumentService)(Nothing).CreateLink(DBS, tempId, New ResolveID(Doc.UniqueId, True))
                Catch ex As Exception
                    BusinessItem.Portal.Trace.Log(ex, BusinessItem)
                End Try

                FI.Delete()
            End If
        End Sub

        ''' <summary>
        ''' Scans the cached IDs of one business object and compares each item's text in the given
        ''' format, ignoring case. The first match wins. With no match the function returns its
        ''' default value of 0.
        ''' </summary>
        Private Function FindIDInner(ByVal BOID As Long, ByVal Find As String, ByVal Format As String) As Long
            For Each CurrID As Long In m_BItem.Portal.Cache.GetCachedIDs(BOID)
                If String.Compare(Find, m_BItem.Portal.Cache.GetItemText(CurrID, Format), True) = 0 Then
                    Return CurrID
                End If
            Next
        End Function

        ''' <summary>
        ''' For a group, each member object is searched in the order of MembersID and the first
        ''' match is returned. An empty member list, or no match in any member, gives 0.
        ''' </summary>
        Protected Function FindID(ByVal BOGUID As String, ByVal Find As String, ByVal Format As String) As Long
            If m_BItem.Portal.ConfigurationInfo.BusinessObjectGroupInfos.Exists(BOGUID) Then
                Dim IDs As String = m_BItem.Portal.ConfigurationInfo.BusinessObjectGroupInfos.Item(BOGUID).MembersID

                If IDs = "" Then
                    Return 0
                Else
                    For Each IDStr As String In Split(IDs, ",")
                        Dim ID As Long = CLng(IDStr)
                        Dim CurrID As Long = FindIDInner(ID, Find, Format)

                        If CurrID <> 0 Then
                            Return CurrID
                        End If
                    Next
                End If
            Else
                Return FindIDInner(m_BItem.Portal.GetItemIDbyGUID(BOGUID), Find, Format)
            End If
        End Function

        ''' <summary>
        ''' Returns the ID from column 0 of the row whose update column matches this sheet row's
        ''' cell. It returns Nothing when the update column is unset or missing from the sheet, when
        ''' the table is empty or not loaded, or when nothing matches.
        ''' </summary>
        Protected Function FindExistingItemID() As Object
            If UpdateColumnName <> "" AndAlso Me.Columns.ContainsKey(UpdateColumnName) Then
                If m_ExistingItemsTable IsNot Nothing AndAlso m_ExistingItemsTable.RowCount > 0 Then
                    Dim RowIndex As Integer = m_ExistingItemsTable.GetRowIndex(GetValue(m_ExcelDataRowIndex, UpdateColumnName), UpdateColumnName)

                    If RowIndex >= 0 Then
                        Return CLng(m_ExistingItemsTable.GetValue(RowIndex, 0))
                    End If
                End If
            End If
        End Function

        ''' <summary>
        ''' Setting Cancel to True means the sheet does not need a column for this required
        ''' property.
        ''' </summary>
        Protected Overridable Sub OnCheckRequiredColumnsAvailable(ByVal PropName As String, ByRef Cancel As Boolean)
            'Nothing to do
        End Sub

        ''' <summary>
        ''' Skipped for OverrideOnlyExistingData, which never creates items. A required property
        ''' needs a column unless a hook cancels it, it is managed, or it has a default value. A
        ''' browse property is also excused when tbw2DefaultValues has entries for its business
        ''' object.
        ''' </summary>
        Protected Sub CheckRequiredColumnsAvailable(ByVal BOGUID As String, ByRef Message As String)
            If m_ImportOption <> ImportOptionEnum.OverrideOnlyExistingData Then
                Dim BOInfo As BusinessObjectInfo = BusinessItem.Portal.ConfigurationInfo.BusinessObjectInfos.Item(BOGUID)

                For i As Integer = 0 To BOInfo.PropertyInfos.Count - 1
                    Dim Prop As PropertyInfo = BOInfo.PropertyInfos.Item(i)

                    If Prop.RequiresValue Then
                        Dim Cancel As Boolean = False
                        OnCheckRequiredColumnsAvailable(Prop.Name, Cancel)
                        If Cancel = False AndAlso Prop.IsManaged = False AndAlso Prop.DefaultValue = "" Then
                            ' Single quotes in the GUID are doubled because it is placed inside an
                            ' SQL string literal.
                            If Prop.BrowseGUID = "" OrElse CInt(BusinessItem.Portal.GetSQLValue("SELECT COUNT(*) FROM tbw2DefaultValues WHERE DefaultValue_BusinessObject_Guid='" & Replace(Prop.BrowseGUID, "'", "''") & "'")) <= 0 Then
                                CheckColumnAvailable(Prop.Name, Message)
                            End If
                        End If
                    End If
                Next
            End If
        End Sub

        ''' <summary>
        ''' Makes SetItemByCache match ID columns exactly when True.
        ''' </summary>
        Public Property SearchForListEntriesByMatchExact As Boolean
            Get
                Return m_FindIDMatchExact
            End Get
            Set(ByVal value As Boolean)
                m_FindIDMatchExact = value
            End Set
        End Property

        ''' <summary>
        ''' OnCheckColumnsAvailable, CheckRequiredColumnsAvailable, OnImport and ImportItems all
        ''' read this value, so it has to be set before the import starts.
        ''' </summary>
        Public Property ImportOption As ImportOptionEnum
            Get
                Return m_ImportOption
            End Get
            Set(ByVal value As ImportOptionEnum)
                m_ImportOption = value
            End Set
        End Property

        ''' <summary>
        ''' Used as the caption key for the status text and as the label of the progress bar.
        ''' </summary>
        Public Property ImportName As String
            Get
                Return m_ImportName
            End Get
            Set(ByVal value As String)
                m_ImportName = value
            End Set
        End Property
    End Class


End Namespace
