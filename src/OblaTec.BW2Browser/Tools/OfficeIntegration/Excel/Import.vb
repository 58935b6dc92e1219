' Imports an Excel workbook into business data through a fixed sequence with overridable hooks.
' Import checks that Excel is present, asks for a file, opens the sheet from ChooseSheet and reads
' the header row into a case-insensitive map of column names to indexes. OnCheckColumnsAvailable
' can then report missing columns, which the user may accept or reject. OnImport queues statements
' in a DBScript that runs as one transaction, and the same script then runs OnWriteLogFile in a
' second transaction. Subclasses read cells through GetValue, GetFormattedValue and
' GetFormattedListValue, which record conversion failures in the shared Log instead of throwing.
Imports System.Globalization
Imports OblaTec.BW2Global
Imports OblaTec.BW2Browser.Database
Imports OblaTec.BW2Browser.Infos
Imports OblaTec.BW2Browser.Interfaces
Imports OblaTec.BW2Browser.BusinessObjects


Namespace Tools.OfficeIntegration.Excel

Public Class Import

    ''' <summary>
    ''' Created by the constructor for the business item. It collects per-cell failures and changed
    ''' properties, and Import's Finally block disposes and clears it, so Log returns Nothing after
    ''' that block has run.
    ''' </summary>
    Private m_Log As Log
    Private m_BItem As BusinessItem
    ''' <summary>
    ''' Maps lower-cased header text to its column index. InitColumns fills it, and the first
    ''' occurrence of a repeated name is the one kept.
    ''' </summary>
    Private m_Columns As New Hashtable
    Private m_xlBook As Workbook
    Private m_xlSheet As Workbook.Sheet
    ''' <summary>
    ''' These defaults are overwritten by the arguments of each Import call.
    ''' </summary>
    Private m_StartColumnIndex As Integer = 1
    Private m_ColumnHeaderRowIndex As Integer = 1
    Private m_StartDataRowIndex As Integer = 2


#Region "Types"

    'enumeration for value types
    Public Enum Type
        ''' <summary>
        ''' Phone and Custom have no branch in GetFormattedValue, which returns Nothing for them.
        ''' </summary>
        [String] = 1
        Number = 2
        Phone = 3
        [Date] = 4
        Custom = 6
        [Bool] = 7
    End Enum

#End Region


#Region "New"

    Public Sub New(ByVal BItem As BusinessItem)
        m_BItem = BItem
        m_Log = New Log(m_BItem)
    End Sub

#End Region


#Region "Methods"

    ''' <summary>
    ''' Releases the sheet before closing the workbook without saving. Both fields are cleared, so
    ''' later calls do nothing. Any error is swallowed, which lets it run both from HandleException
    ''' and from Import's Finally block.
    ''' </summary>
    Protected Sub CloseExcel()

        Try
            'close excel object
            If m_xlSheet IsNot Nothing Then
                m_xlSheet.Release()
                m_xlSheet = Nothing
            End If

            'close excel object
            If m_xlBook IsNot Nothing Then
                m_xlBook.Close(False)
                m_xlBook = Nothing
            End If

            'OK
            Return

        Catch : End Try

    End Sub

    ''' <summary>
    ''' Builds the message from the caption key. When CheckExcelInstalled is set and Excel is
    ''' absent, it appends the not-installed caption; otherwise it appends the exception text. It
    ''' then closes Excel, traces the message and passes a BW2Exception wrapping the original to
    ''' ExecuteAsInteractive.
    ''' </summary>
    Protected Sub HandleException(ByVal Ex As Exception, ByVal ExceptionCaptionKey As String, ByVal CheckExcelInstalled As Boolean)

        'display error
        Dim ErrMsg As String = m_BItem.GetCaptionByKey(ExceptionCaptionKey)
        If CheckExcelInstalled AndAlso Not Application.ExcelInstalled Then
            ErrMsg &= " " & Utilities.GetApplicationNotInstalledCaption(m_BItem.Portal, "Excel")
        Else
            ErrMsg &= " " & Ex.Message
        End If


        'close excel
        CloseExcel()

        'OK
        m_BItem.Portal.Trace.Log(ErrMsg, Me)
        m_BItem.ExecuteAsInteractive(Of IInteractive)(Sub(i) Throw New BW2Exception(Ex.Message, Ex), Me)

    End Sub

    ''' <summary>
    ''' Subclasses add their statements to DBS here. The begin-transaction is already queued, and
    ''' Execute runs right after this returns.
    ''' </summary>
    Protected Overridable Sub OnImport(ByVal DBS As DBScript)
    End Sub

    Protected Overridable Sub OnBeforeImport()
    End Sub

    ''' <summary>
    ''' Receives the script after it has executed, together with its result set.
    ''' </summary>
    Protected Overridable Sub OnAfterImport(ByVal DBS As DBScript, ByVal RS As ResultSet)
    End Sub

    ''' <summary>
    ''' With the defaults, headers are in row 1, scanning starts at column 1 and data begins at row
    ''' 2.
    ''' </summary>
    Public Sub Import(Optional ByVal ColumnHeaderRowIndex As Integer = 1, Optional ByVal StartColumnIndex As Integer = 1, Optional ByVal StartDataRowIndex As Integer = 2)

        'get column header row and the first column to search
        m_ColumnHeaderRowIndex = ColumnHeaderRowIndex
        m_StartColumnIndex = StartColumnIndex
        m_StartDataRowIndex = StartDataRowIndex

        'check if excel object is accessible
        If Not Application.ExcelInstalled Then
            ' This return and the cancel return below come before the Try, so the Finally cleanup,
            ' including disposal of m_Log, does not run for them.
            m_BItem.ExecuteAsInteractive(Of IInteractive)(Sub(i)
                                                              Throw New BW2Exception(Utilities.GetApplicationNotInstalledCaption(m_BItem.Portal, "Excel"))
                                                          End Sub, Me)
            Return
        End If

        'get file name and close if no file is selected
        Dim FN As String = FileDialog.OpenFile("", "Microsoft Excel Files (*.xls, *.xlsx, *.xlsm)|*.xls;*.xlsx;*.xlsm")
        ' An empty name means the dialog was cancelled, and nothing has been opened yet.
        If FN = "" Then Return

        'try to create excel object
        Dim DBS As DBScript = Nothing
        Try

            'open excel and retrieve reference to the chosen sheet
            m_BItem.Application.Hourglass()
            m_BItem.Application.StatusProgressVisible = True
            m_BItem.UpdateProgressBar(10, "OpenExcel")

            'open workbook and choose sheet
            m_xlBook = New Workbook(m_BItem.Portal, FN, AccessMethod.Open)
            ' Overridable; the default takes the first sheet.
            m_xlSheet = ChooseSheet()

            'run code before importing data
            OnBeforeImport()

            'import columns and check structure
            Dim Err As String = ""
            Try
                m_BItem.UpdateProgressBar(20, "CheckFileStructure")

                'initialise columns
                InitColumns(Err)

                'check structure
                CheckColumnsAvailable(Err)

            Catch Ex As Exception
                HandleException(Ex, "ActionFailed", False)
                Return
            End Try

            'ask user what to do if errors occur
            If Err <> "" Then
                Dim Msg As String = m_BItem.GetCaptionByKey("FileStructureInvalid")
                Msg &= vbNewLine & Err
                ' Only an explicit No stops the import, and the Finally block still closes Excel.
                Dim RetVal As YesNoResult = m_BItem.Ask(Of IInteractive)(YesNoResult.Yes, Msg, "Prime", False, Nothing, Nothing)
                If RetVal = YesNoResult.No Then Return
            End If

            'start import of data
            DBS = m_BItem.Portal.CreateDBScript
            Try
                m_BItem.UpdateProgressBar(20, "ImportData")
                ' The transaction start is queued before the subclass statements, and commit-all
                ' makes Execute commit them together.
                DBS.AddBeginTransaction()
                DBS.AddCommitAllTransactionsOnExecute()
                OnImport(DBS)
                Dim RS As ResultSet = DBS.Execute

                'OK
                OnAfterImport(DBS, RS)

            Catch Ex As Exception
                HandleException(Ex, "ActionFailed", False)
                Return
            End Try

            'write the log
            Try
                ' The same script object gets a second begin and commit pair around the log
                ' statements added by OnWriteLogFile.
                DBS.AddBeginTransaction()
                DBS.AddCommitAllTransactionsOnExecute()
                OnWriteLogFile(DBS)
                DBS.Execute()

            Catch Ex As Exception
                HandleException(Ex, "ActionFailed", False)
                Return
            End Try

            'OK
            Return

        Catch Ex As Exception
            ' Only this outer handler checks whether Excel is installed, since opening the
            ' workbook is inside this block.
            HandleException(Ex, "ActionFailed", True)
            Return

        Finally
            'close excel object, etc.
            m_BItem.Application.EndHourglass()
            m_BItem.Application.StatusProgressVisible = False
            CloseExcel()
            m_Log.Dispose()
            m_Log = Nothing
            If DBS IsNot Nothing Then DBS.Dispose()
        End Try
    End Sub

    Protected Overridable Function ChooseSheet() As Workbook.Sheet

        'OK
        Return m_xlBook.GetSheet(1)
    End Function

    Protected Overridable ReadOnly Property Sheet() As Workbook.Sheet
        Get
            Return m_xlSheet
        End Get
    End Property

    Protected ReadOnly Property BusinessItem() As BusinessItem
        Get
            Return m_BItem
        End Get
    End Property

    Protected ReadOnly Property Columns() As Hashtable
        Get
            Return m_Columns
        End Get
    End Property

    Protected ReadOnly Property ColumnHeaderRowIndex() As Integer
        Get
            Return m_ColumnHeaderRowIndex
        End Get
    End Property

    Protected ReadOnly Property StartColumnIndex() As Integer
        Get
            Return m_StartColumnIndex
        End Get
    End Property

    Protected ReadOnly Property StartDataRowIndex() As Integer
        Get
            Return m_StartDataRowIndex
        End Get
    End Property


    ''' <summary>
    ''' Logs only a property that changed on an item with a non-zero ID, so new items are not logged
    ''' as modifications.
    ''' </summary>
    Protected Sub CheckProperty(ByVal BItem As BusinessItem, ByVal Prop As BusinessProperty, ByVal ItemCode As String, ByVal ColumnName As String)
        If Prop.HasChanged AndAlso BItem.ID <> 0 Then m_Log.LogChangedProperty(ItemCode, BItem, ColumnName, Prop, "")
    End Sub

    ''' <summary>
    ''' Reads the header row from StartColumnIndex rightwards and stops at the first cell that is
    ''' empty after trimming. For example, headers "Code", "Name", "code" and a blank cell give
    ''' code→1 and name→2, add a duplicate message for column 3, and stop at column 4.
    ''' </summary>
    Private Sub InitColumns(ByRef Message As String)

        'initialize column names
        Dim Row As Integer = m_ColumnHeaderRowIndex
        Dim Column As Integer = m_StartColumnIndex
        Dim CN As String = GetValue(Row, Column).ToLower(CultureInfo.InvariantCulture)
        Do While CN <> ""

            'check for duplicates
            If m_Columns.ContainsKey(CN) Then
                If Message <> "" Then Message &= vbNewLine
                Message &= "Column name '" & CN & "' occurs multiple times. The first occurrence will be used."

            Else
                m_Columns.Add(CN, Column)
            End If

            'next column
            Column += 1
            CN = GetValue(Row, Column).ToLower(CultureInfo.InvariantCulture)
        Loop
    End Sub

    ''' <summary>
    ''' Returns -1 when the name is not in the header map.
    ''' </summary>
    Private Function GetColumnIndex(ByVal ColumnName As String) As Integer

        If m_Columns.ContainsKey(ColumnName.ToLower(CultureInfo.InvariantCulture)) Then
            Return CInt(m_Columns(ColumnName.ToLower(CultureInfo.InvariantCulture)))
        Else
            Return -1
        End If
    End Function

    Protected Overridable Sub OnCheckColumnsAvailable(ByRef Message As String)
    End Sub

    Private Sub CheckColumnsAvailable(ByRef Message As String)
        OnCheckColumnsAvailable(Message)
    End Sub

    ''' <summary>
    ''' Intended for use in OnCheckColumnsAvailable. It appends the localized missing-column caption
    ''' with the name filled in; the placeholder is matched case-insensitively.
    ''' </summary>
    Protected Sub CheckColumnAvailable(ByVal ColumnName As String, ByRef Message As String)
        If Not m_Columns.ContainsKey(ColumnName.ToLower(CultureInfo.InvariantCulture)) Then
            If Message <> "" Then Message &= vbNewLine
            Message &= Replace(m_BItem.GetCaptionByKey("MissingExcelColumn"), "[{ColumnName}]", ColumnName, , , CompareMethod.Text)
        End If
    End Sub

    ''' <summary>
    ''' Assigns through ManagedValue and then logs the change. Errors are only traced, so one bad
    ''' value does not stop the row being processed.
    ''' </summary>
    Public Sub SetValue(ByVal BItem As BusinessItem, ByVal PropName As String, ByVal NewValue As Object, ByVal ItemCode As String, ByVal ColumnName As String)

        Try
            'Log changes on modifications of the BusinessItem
            Dim Prop As BusinessProperty = BItem.Properties(PropName)
            Prop.ManagedValue = NewValue
            CheckProperty(BItem, Prop, ItemCode, ColumnName)


        Catch Ex As Exception
            m_BItem.Portal.Trace.Log(Ex.Message, Me)
        End Try
    End Sub

    ''' <summary>
    ''' Looks up a translation entry by a case-insensitive code under the object type named by the
    ''' property's BrowseGUID. Single quotes are doubled for the SQL literal. If nothing matches, it
    ''' creates an entry, or throws when CreateIfNotExisting is False. Empty text returns 0.
    ''' </summary>
    Protected Overridable Function GetListID(ExcelValue As String, PropName As String, BOInfo As BusinessObjectInfo, Optional CreateIfNotExisting As Boolean = True) As Long
        'Let us search a translation with the exact description first
        If ExcelValue = "" Then Return 0
        Dim BOGUID As String = BOInfo.PropertyInfos(PropName).BrowseGUID
        Dim TranslationBOID As Long = m_BItem.Portal.GetItemIDbyGUID(BOGUID)
        Dim TranslationID As Long = CLng(m_BItem.GetSQLValue("SELECT Translation_ID FROM tbw2Translations WHERE Translation_BOID = " & TranslationBOID & " AND LOWER(Translation_Code) = LOWER('" & Replace(ExcelValue, "'", "''") & "')"))
        If TranslationID = 0 Then
            'No translation found with that name, then let's create one.
            If CreateIfNotExisting Then
                Dim Translation As BusinessItem = m_BItem.CreateItem(BOGUID, True)
                Try
                    Translation.Properties("Translation_Code").Value = ExcelValue
                    Translation.Properties("Translation_Caption" & m_BItem.Portal.User.CurrentLanguage).Value = ExcelValue
                    ' For each of the five captions, the pending flag is set only where the
                    ' caption is empty. The caption just set for the current language therefore
                    ' counts as not pending.
                    If Translation.Properties.Exists("TranslationPending_01") Then
                        For i As Integer = 1 To 5
                            Translation.Properties("TranslationPending_0" & i).Value = (CStr(Translation.Properties("Translation_Caption0" & i).Value) = "")
                        Next i
                    End If
                    Translation.SaveAndClose()
                Finally
                    Translation.Close()
                End Try
                ' ID is read after the item has been saved and closed.
                Return Translation.ID
            Else
                Throw New Exception("Item not found")
            End If
        Else
            Return TranslationID
        End If
    End Function

    ''' <summary>
    ''' Converts the cell text for the given type and logs failures rather than throwing. Number
    ''' strips apostrophes, so "1'234.5" becomes 1234.5 as a Decimal, while empty or non-numeric
    ''' text gives 0. Bool is true only for "true" in any case or for "1". Date treats numeric text
    ''' as an OLE automation date; empty text, 0 or unparsable text gives DateTime.MinValue.
    ''' </summary>
    Public Overridable Function GetFormattedValue(ByVal RowIndex As Integer, ByVal ColumnName As String, ByVal Type As Type, ByVal ItemCode As String) As Object

        'try to retrieve value from a column
        Dim Value As String = ""
        Try
            Value = GetValue(RowIndex, ColumnName)
        Catch Ex As Exception
            m_Log.LogExcelFailure(ItemCode, ColumnName, Value, Ex.Message)
            ' A read failure returns the empty string whatever Type was requested.
            Return Value
        End Try

        'format value
        Select Case Type
            Case Type.String
                Return Value

            Case Type.Number
                Try
                    If Value = "" Then Return 0
                    Value = Trim(Replace(Value, "'", ""))
                    If IsNumeric(Value) Then
                        Return CDec(Value)
                    Else
                        m_Log.LogExcelFailure(ItemCode, ColumnName, Value, "Invalid numeric value")
                        Return 0
                    End If
                Catch Ex As Exception
                    m_Log.LogExcelFailure(ItemCode, ColumnName, Value, Ex.Message)
                    Return 0
                End Try

            Case Type.Bool
                Try
                    Return Value <> "" AndAlso (0 = String.Compare(Value, "true", True) OrElse 0 = String.Compare(Value, "1", True))
                Catch Ex As Exception
                    m_Log.LogExcelFailure(ItemCode, ColumnName, Value, Ex.Message)
                    Return False
                End Try

            Case Type.Date
                Try
                    If Value = "" Then Return DateTime.MinValue
                    If IsNumeric(Value) Then
                        'excel stores dates as double values (OLE automation dates)
                        Dim D As Double = CDbl(Value)
                        If D = 0 Then Return DateTime.MinValue
                        Return DateTime.FromOADate(D)
                    Else
                        Return DateTime.Parse(Value)
                    End If
                Catch Ex As Exception
                    m_Log.LogExcelFailure(ItemCode, ColumnName, Value, Ex.Message)
                    Return DateTime.MinValue
                End Try
            Case Else
        End Select
        Return Nothing
    End Function

    ''' <summary>
    ''' Resolves the cell text to a list entry ID through GetListID. Empty cells and lookup failures
    ''' are logged and give 0.
    ''' </summary>
    Public Overridable Function GetFormattedListValue(ByVal RowIndex As Integer, ByVal ColumnName As String, PropName As String, BOInfo As BusinessObjectInfo, CreateNotExisting As Boolean, ByVal ItemCode As String) As Object

        'try to retrieve value from a column
        Dim Value As String = ""
        Try
            Value = GetValue(RowIndex, ColumnName)

        Catch Ex As Exception
            m_Log.LogExcelFailure(ItemCode, ColumnName, Value, Ex.Message)
            Return 0
        End Try

        If Value = "" Then
            m_Log.LogExcelFailure(ItemCode, ColumnName, Value, "Listentry is empty")
            Return 0
        End If

        'format value
        Try
            Return GetListID(Value, PropName, BOInfo, CreateNotExisting)

        Catch Ex As Exception
            m_Log.LogExcelFailure(ItemCode, ColumnName, Value, Ex.Message)
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Hook called after every read by column name.
    ''' </summary>
    Protected Overridable Sub OnAfterGetValue(RowIndex As Integer, ColumnName As String)
    End Sub


    Public Function GetValue(ByVal RowIndex As Integer, ByVal ColumnName As String) As String

        'columns names are case insensitive, the lookup uses lower case
        Dim ColIndex As Integer = GetColumnIndex(ColumnName)


        'get value
        Dim RetVal As String = GetValue(RowIndex, ColIndex)

        OnAfterGetValue(RowIndex, ColumnName)

        'OK
        Return RetVal
    End Function

    ''' <summary>
    ''' Reads and trims the cell. If the read fails, it traces the error and throws the localized
    ''' ErrorAtExcelRow message with the row and column filled in and the text placeholder left
    ''' empty.
    ''' </summary>
    Public Function GetValue(ByVal RowIndex As Integer, ByVal ColumnIndex As Integer) As String

        'try to retrieve value
        Dim RetVal As String = ""
        Try
            RetVal = Trim(Sheet.Value(RowIndex, ColumnIndex))

        Catch Ex As Exception
            m_BItem.Portal.Trace.Log(Ex.Message, Me)
            Throw New Exception(Replace(Replace(Replace(Replace(m_BItem.GetCaptionByKey("ErrorAtExcelRow"),
                                                                "[{RowIndex}]", CStr(RowIndex)),
                                                        "[{ColumnIndex}]", CStr(ColumnIndex)),
                                                "[{Text}]", ""),
                                        "[{Explanation}]", m_BItem.GetCaptionByKey("CouldNotReadExcelValue")))
        End Try

        'OK
        Return RetVal
    End Function

    Public ReadOnly Property Log() As Log
        Get
            Return m_Log
        End Get
    End Property

    ''' <summary>
    ''' The default only moves the progress bar to 100. Overrides can add log statements to DBS,
    ''' which Import then executes.
    ''' </summary>
    Protected Overridable Sub OnWriteLogFile(DBS As DBScript)
        m_BItem.UpdateProgressBar(100, "WriteLogFile")
    End Sub

#End Region

End Class

End Namespace
