' Fills a display column for a range of rows by turning the IDs held in a parent column into text.
' Start picks one of three paths. A full-translate statement runs TranslateFullInner. An "FT:"
' format runs the shared FullTranslate, which builds one SQL query per business object type.
' Anything else runs TranslateNormalInner, which looks each row up in the portal cache. Results go
' into the column's typed Storage arrays, and if anything throws, the whole row range is
' overwritten with "[error]". Option Compare Text makes every = comparison and string Select Case
' in this file case-insensitive.
Option Compare Text

Imports OblaTec.BW2Browser.Infos
Imports System.Text.RegularExpressions
Imports System.Text
Imports OblaTec.BW2Global
Imports BW2Global
Imports OblaTec.BW2Browser.Tools

Namespace Tools
  Friend Class Translator
    ''' <summary>
    ''' Index of the column that holds the source IDs (or GUIDs); it is taken from the translated
    ''' column's Parent.
    ''' </summary>
    Private m_ParentIndex As Integer
    ''' <summary>
    ''' Used as the business-object-type column index on the "FT:" path. It starts at -1, and while
    ''' it stays -1 FullTranslate returns at once without writing any row, so callers must set it
    ''' before Start.
    ''' </summary>
    Friend m_Parent2Index As Integer
    Private m_ColumnIndex As Integer
    Private m_FromRowIndex As Integer
    Private m_ToRowIndex As Integer
    Private m_Columns() As ColumnStructure
    ''' <summary>
    ''' Passed to the cache's GetItemText on the normal path so the text comes out in this language.
    ''' </summary>
    Private m_LanguageNumber As Integer
    Private m_t As Table

    Friend Sub New(ByVal t As Table, ByVal Columns() As ColumnStructure, ByVal ColumnIndex As Integer, ByVal FromRow As Integer, ByVal ToRow As Integer, ByVal LanguageNumber As Integer)
      m_Columns = Columns
      m_ColumnIndex = ColumnIndex
      m_FromRowIndex = FromRow
      m_ToRowIndex = ToRow
      m_t = t
      m_ParentIndex = m_Columns(m_ColumnIndex).Parent
      m_Parent2Index = -1
      m_LanguageNumber = LanguageNumber
    End Sub

    ''' <summary>
    ''' Must run after construction and after any change to m_Parent2Index. A non-empty
    ''' FullTranslateStatement takes priority over the format prefix.
    ''' </summary>
    Public Sub Start()
      If m_Columns(m_ColumnIndex).FullTranslateStatement <> "" Then
        TranslateFull()
      Else
        ' StartsWith is the .NET method, so this prefix test stays case-sensitive despite Option
        ' Compare Text.
        If m_Columns(m_ColumnIndex).TranslateFormat.StartsWith("FT:") Then
          ' "FT:x:Short" splits into three parts and uses "Short" as the format. "FT:" or "FT:x"
          ' gives fewer parts, so FullTranslate falls back to its default "Medium".
          Dim arr() As String = Split(m_Columns(m_ColumnIndex).TranslateFormat, ":")
          If arr.Length = 3 Then
            FullTranslate(Portal.CurrentInstance, arr(2))
          Else
            FullTranslate(Portal.CurrentInstance)
          End If
        Else
          TranslateNormal()
        End If
      End If
    End Sub

    ''' <summary>
    ''' Finds the business object type of a cached item and reads the text of its picture-name
    ''' property through the text service. Plain properties are searched first, then stream
    ''' properties. If both kinds have one, the stream value replaces the plain one because the
    ''' second loop always runs. Any exception is swallowed, so the result is "" or whatever was
    ''' found before the failure.
    ''' </summary>
    Private Function GetPictureText(ByVal ID As Long) As String
      Dim Text As String = ""
      Try
        With m_Columns(m_ColumnIndex)
          Dim BOID As Long = .Portal.Cache.GetItemBOID(ID)
          ' A BOID of 0 means the cache has no type for the item, so "" is returned.
          If BOID <> 0 Then
            Dim BOInfo As Infos.BusinessObjectInfo = .Portal.ConfigurationInfo.BusinessObjectInfos(BOID)
            'text
            For i As Integer = 0 To BOInfo.PropertyInfos.Count - 1
              Dim PropInfo As Infos.PropertyInfo = BOInfo.PropertyInfos(i)
              If PropInfo.m_ContentType = Infos.PropertyInfo.ContentType.ctPictureName Then
                Dim PropInfoName As String = "[{" & PropInfo.m_Name & "}]"
                Text = .Portal.BusinessItemTextService.GetText(ID, PropInfoName)
                Exit For
              End If
            Next i
            'stream
            For i As Integer = 0 To BOInfo.StreamPropertyInfos.Count - 1
              Dim PropInfo As Infos.PropertyInfo = BOInfo.StreamPropertyInfos(i)
              If PropInfo.m_ContentType = Infos.PropertyInfo.ContentType.ctPictureName Then
                ' Stream properties are addressed as "[{Field_Name}]", while plain ones use
                ' "[{Name}]".
                Dim PropInfoName As String = "[{" & PropInfo.m_Field & "_" & PropInfo.m_Name & "}]"
                Text = .Portal.BusinessItemTextService.GetText(ID, PropInfoName)
                Exit For
              End If
            Next i
          End If
        End With
      Catch
      End Try
      Return Text
    End Function

    ''' <summary>
    ''' Same search as the ID overload, but the caller already holds the cache item and its type.
    ''' The text is therefore read straight from the cache item instead of going through the text
    ''' service.
    ''' </summary>
    Private Function GetPictureText(ByVal CacheItem As Cache.CacheItem, BOInfo As Infos.BusinessObjectInfo) As String
      Dim Text As String = ""
      Try
        With m_Columns(m_ColumnIndex)
          'text
          For i As Integer = 0 To BOInfo.PropertyInfos.Count - 1
            Dim PropInfo As Infos.PropertyInfo = BOInfo.PropertyInfos(i)
            If PropInfo.m_ContentType = Infos.PropertyInfo.ContentType.ctPictureName Then
              Dim PropInfoName As String = "[{" & PropInfo.m_Name & "}]"
              Text = .Portal.m_Cache.GetItemText(CacheItem, BOInfo, PropInfoName)
              Exit For
            End If
          Next i
          'stream
          For i As Integer = 0 To BOInfo.StreamPropertyInfos.Count - 1
            Dim PropInfo As Infos.PropertyInfo = BOInfo.StreamPropertyInfos(i)
            If PropInfo.m_ContentType = Infos.PropertyInfo.ContentType.ctPictureName Then
              Dim PropInfoName As String = "[{" & PropInfo.m_Field & "_" & PropInfo.m_Name & "}]"
              Text = .Portal.m_Cache.GetItemText(CacheItem, BOInfo, PropInfoName)
              Exit For
            End If
          Next i
        End With
      Catch
      End Try
      Return Text
    End Function

    ''' <summary>
    ''' Replaces every "bw2itemread" in the text (any case) with "read" or "unread", using the
    ''' Boolean that the first column named bw2itemread holds for this row. For example,
    ''' "mail_bw2itemread" becomes "mail_read" when the flag is True. Without such a column, or on
    ''' any exception, the text comes back unchanged.
    ''' </summary>
    Private Function UpdateItemReadPictureText(Text As String, RowIndex As Integer) As String
      Try
        If InStr(Text, "bw2itemread", CompareMethod.Text) > 0 Then
          Dim found As Boolean = False
          ' i is declared outside the loop so that, after Exit For, it still points at the
          ' matching column used below.
          Dim i As Integer
          For i = 0 To m_Columns.GetUpperBound(0)
            ' If() turns a Nothing column name into "", so the comparison never sees Nothing.
            If String.Equals(If(m_Columns(i).Name, ""), "bw2itemread", StringComparison.InvariantCultureIgnoreCase) Then
              found = True
              Exit For
            End If
          Next
          If Not found Then
            Return Text
          Else
            Dim newText As String = Text
            If m_Columns(i).Storage.Booleans(RowIndex) Then
              newText = Replace(newText, "bw2itemread", "read", 1, -1, CompareMethod.Text)
            Else
              newText = Replace(newText, "bw2itemread", "unread", 1, -1, CompareMethod.Text)
            End If
            Return newText
          End If
        Else
          Return Text
        End If
      Catch
        Return Text
      End Try
    End Function

    ''' <summary>
    ''' Writes text into the storage array that matches the column's data type. Data types not
    ''' listed here are ignored.
    ''' </summary>
    Private Sub SetStorageValue(ByVal Column As ColumnStructure, ByVal StorageIndex As Integer, ByVal Value As String)
      ' Empty text resets the slot: False for Booleans, "" for strings, and Nothing (the type's
      ' default value, such as 0) for the rest.
      If Value = "" Then
        Select Case Column.DataType
          Case BW2Global.DataTypeEnum.tBoolean
            Column.Storage.Booleans(StorageIndex) = False
          Case BW2Global.DataTypeEnum.tByte
            Column.Storage.Bytes(StorageIndex) = Nothing
          Case BW2Global.DataTypeEnum.tByteArray
            Column.Storage.ByteArrays(StorageIndex) = Nothing
          Case BW2Global.DataTypeEnum.tDate
            Column.Storage.Dates(StorageIndex) = Nothing
          Case BW2Global.DataTypeEnum.tDecimal
            Column.Storage.Decimals(StorageIndex) = Nothing
          Case BW2Global.DataTypeEnum.tDouble
            Column.Storage.Doubles(StorageIndex) = Nothing
          Case BW2Global.DataTypeEnum.tInteger
            Column.Storage.Integers(StorageIndex) = Nothing
          Case BW2Global.DataTypeEnum.tLong
            Column.Storage.Longs(StorageIndex) = Nothing
          Case BW2Global.DataTypeEnum.tShort
            Column.Storage.Shorts(StorageIndex) = Nothing
          Case BW2Global.DataTypeEnum.tString, BW2Global.DataTypeEnum.tString
            Column.Storage.Strings(StorageIndex) = ""
        End Select
      Else
        ' Non-empty text goes through VB's implicit string conversion. That conversion follows the
        ' current culture and throws on text that does not parse, and the callers' Catch blocks
        ' turn that into "[error]" rows.
        Select Case Column.DataType
          Case BW2Global.DataTypeEnum.tBoolean
            Column.Storage.Booleans(StorageIndex) = Value
          Case BW2Global.DataTypeEnum.tByte
            Column.Storage.Bytes(StorageIndex) = Value
          Case BW2Global.DataTypeEnum.tByteArray
            ' Byte arrays cannot be converted implicitly, so TextConverter builds the bytes from
            ' the text.
            Column.Storage.ByteArrays(StorageIndex) = TextConverter.TextToByteArray(Value)
          Case BW2Global.DataTypeEnum.tDate
            Column.Storage.Dates(StorageIndex) = Value
          Case BW2Global.DataTypeEnum.tDecimal
            Column.Storage.Decimals(StorageIndex) = Value
          Case BW2Global.DataTypeEnum.tDouble
            Column.Storage.Doubles(StorageIndex) = Value
          Case BW2Global.DataTypeEnum.tInteger
            Column.Storage.Integers(StorageIndex) = Value
          Case BW2Global.DataTypeEnum.tLong
            Column.Storage.Longs(StorageIndex) = Value
          Case BW2Global.DataTypeEnum.tShort
            Column.Storage.Shorts(StorageIndex) = Value
          Case BW2Global.DataTypeEnum.tString, BW2Global.DataTypeEnum.tString
            Column.Storage.Strings(StorageIndex) = Value
        End Select
      End If
    End Sub

    ''' <summary>
    ''' Only asynchronous columns track per-row completion; for other columns the flag is left
    ''' untouched.
    ''' </summary>
    Private Sub SetStorageIsTranslated(ByVal Column As ColumnStructure, ByVal StorageIndex As Integer)
      If Column.Asynchronous Then
        Column.Storage.IsTranslated(StorageIndex) = 1
      End If
    End Sub

    ''' <summary>
    ''' Marks every row in the range as "[error]" in the Strings array, whatever the column's data
    ''' type, and flags each one as translated. If an exception occurs, the loop stops and the
    ''' exception is swallowed.
    ''' </summary>
    Private Sub SetStorageErrors(ByVal Column As ColumnStructure)
      Try
        For i As Integer = m_FromRowIndex To m_ToRowIndex
          Column.Storage.Strings(i) = "[error]"
          SetStorageIsTranslated(Column, i)
        Next
      Catch ex As Exception

      End Try
    End Sub

    ''' <summary>
    ''' Returns "" when there is no format, the ID is 0, or the translation tree maps the ID to 0.
    ''' Otherwise, an item missing from the cache gets its text from the table's
    ''' AddFullTranslateItem. Cached items give their picture text, or the formatted text in
    ''' m_LanguageNumber. Either way, the result goes through the read/unread substitution for this
    ''' row.
    ''' </summary>
    Private Function GetTranslated(ByVal TransTree As Cache.TranslationTree, _
                                   ByVal Column As ColumnStructure, _
                                   ByVal ID As Long, _
                                   ByVal Format As String, _
                                   ByVal StorageIndex As Integer) As String
      If Format = "" Then
        Return ""
      End If
      If ID = 0 Then
        Return ""
      End If
      Dim DisplayName As String = ""

      If TransTree IsNot Nothing Then
        ' The tree maps the parent ID to the ID that is actually displayed, so the cache check
        ' below uses the mapped ID.
        ID = TransTree.Translate(ID)
        If ID = 0 Then
          Return ""
        End If
      End If

      If Column.Portal.m_Cache.CacheExists(ID) = False Then
        'cacheitem is not available
        DisplayName = m_t.AddFullTranslateItem(ID, Format)
      Else
        ' Case-insensitive under Option Compare Text, so "picturename" also takes the picture
        ' path.
        If Format = "PictureName" Then
          DisplayName = GetPictureText(ID)
        Else
          DisplayName = Column.Portal.m_Cache.GetItemText(m_LanguageNumber, ID, Format)
        End If

      End If
      DisplayName = UpdateItemReadPictureText(DisplayName, StorageIndex)
      Return DisplayName
    End Function

    Friend Sub TranslateNormal()
      ' The translation tree is used only when the column's Translation differs from the parent
      ' column's name. When they match, the parent IDs are displayed directly.
      Dim IsTranslationTree As Boolean = m_Columns(m_ColumnIndex).Translation <> m_Columns(m_ParentIndex).Name
      TranslateNormalInner(IsTranslationTree)
    End Sub

    ''' <summary>
    ''' Walks the row range and reuses the previous row's text when the ID repeats, so sorted or
    ''' grouped data needs far fewer cache lookups. DisplayName and LastID carry that previous
    ''' result from row to row.
    ''' </summary>
    Private Sub TranslateNormalInner(IsTranslationTree As Boolean)
      Dim Column As ColumnStructure = m_Columns(m_ColumnIndex)
      Dim ParentColumn As ColumnStructure = m_Columns(m_ParentIndex)
      Dim currentTransTree As Cache.TranslationTree = Nothing
      If IsTranslationTree Then
        currentTransTree = Column.Portal.Cache.GetTranslationTree(Column.Translation)
      End If
      Dim Format As String = Column.TranslateFormat
      Dim DisplayName As String = ""
      ' Because LastID starts at 0, a leading row with ID 0 counts as a repeat and gets
      ' DisplayName "". That matches what GetTranslated returns for ID 0.
      Dim LastID As Long = 0
      Dim LastMultiIDs As String = ""
      Dim ID As Long = 0

      ' The parent's arrays are read once here rather than once per row.
      Dim Integers() As Integer = ParentColumn.Storage.Integers
      Dim Longs() As Long = ParentColumn.Storage.Longs
      Dim Strings() As String = ParentColumn.Storage.Strings
      Dim DataType As BW2Global.DataTypeEnum = ParentColumn.DataType

      Dim ListSeparator As String = "; "

      For i As Integer = m_FromRowIndex To m_ToRowIndex
        Dim txt As String = ""
        Dim skipTranslation As Boolean = False
        Dim isColumnCopy As Boolean = False
        Select Case DataType
          Case BW2Global.DataTypeEnum.tInteger
            ID = Integers(i)
            isColumnCopy = (ID = LastID)
          Case BW2Global.DataTypeEnum.tLong
            ID = Longs(i)
            isColumnCopy = (ID = LastID)
          Case BW2Global.DataTypeEnum.tString
            ' GUID rows count as repeats only when the string equals the previous row's string
            ' (case-insensitive). In that case ID keeps the value resolved for the earlier row.
            isColumnCopy = (i > m_FromRowIndex AndAlso Strings(i) = Strings(i - 1))
            If Not isColumnCopy Then
              ID = Column.Portal.ConfigurationInfo.GetIDFromGUID(Strings(i))
            End If
          Case BW2Global.DataTypeEnum.tString
            skipTranslation = True
            Dim values As String = Strings(i)
            If values <> "" Then
              If LastMultiIDs = values Then
                SetStorageValue(Column, i, DisplayName)
              Else
                Dim IDs() As String = Split(values, ",")
                If IDs.Length > 0 Then
                  Dim txts(IDs.GetUpperBound(0)) As String
                  Dim builder As New System.Text.StringBuilder
                  For ii As Integer = 0 To IDs.GetUpperBound(0)
                    ID = CLng(IDs(ii))
                    Try
                      txt = GetTranslated(currentTransTree, Column, ID, Format, i)
                      txts(ii) = txt
                    Catch
                      SetStorageErrors(Column)
                      Return
                    End Try
                  Next
                  System.Array.Sort(txts, IDs)
                  For ii As Integer = 0 To txts.GetUpperBound(0)
                    If txts(ii) <> "" Then
                      If builder.Length > 0 Then
                        builder.Append(ListSeparator)
                      End If
                      builder.Append(txts(ii))
                    End If
                  Next
                  DisplayName = builder.ToString
                  LastID = 0
                  LastMultiIDs = Join(IDs, ",")
                  Strings(i) = LastMultiIDs
                  SetStorageValue(Column, i, DisplayName)
                Else
                  SetStorageValue(Column, i, "")
                End If
              End If
            Else
              SetStorageValue(Column, i, "")
            End If
        End Select
        If Not skipTranslation Then
          ' PictureName is always translated again because DisplayName already has read/unread
          ' substituted for an earlier row. Reusing it would copy that row's state instead of this
          ' row's.
          If isColumnCopy AndAlso Format <> "PictureName" Then
            'same value as before
            txt = DisplayName
            txt = UpdateItemReadPictureText(txt, i)
            SetStorageValue(Column, i, txt)
          Else
            Try
              txt = GetTranslated(currentTransTree, Column, ID, Format, i)
              ' Only a freshly translated row updates the remembered text and ID used for later
              ' repeats.
              DisplayName = txt
              LastID = ID
              SetStorageValue(Column, i, txt)
            Catch
              ' One failure marks the whole range as "[error]" and stops the loop. Later rows
              ' therefore get no further values written.
              SetStorageErrors(Column)
              Exit For
            End Try
          End If
        Else
          'Text:   translated List of ID's
        End If
        SetStorageIsTranslated(Column, i)

      Next i
    End Sub

    ''' <summary>
    ''' Resolves display text for many rows at once. IDColumnIndex holds item IDs and
    ''' BOIDColumnIndex holds business object types. Items that the cache can answer are filled
    ''' immediately. The rest are grouped by type into comma-separated ID lists, and each list
    ''' becomes one SQL SELECT. The query results are then written back to every row that had that
    ''' ID. All exceptions are swallowed, so rows already written keep their values.
    ''' </summary>
    Friend Shared Sub FullTranslate(ByVal Portal As Portal, _
                                    ByVal Columns() As ColumnStructure, _
                                    ByVal ColumnIndex As Integer, ByVal IDColumnIndex As Integer, ByVal BOIDColumnIndex As Integer, _
                                    ByVal FromRowIndex As Integer, _
                                    ByVal ToRowIndex As Integer, _
                                    Optional ByVal Format As String = "Medium")
      Try
        ' Without both source columns nothing can be resolved, so the method writes nothing.
        If BOIDColumnIndex < 0 OrElse IDColumnIndex < 0 Then
          Exit Sub
        End If
        Dim Column As Integer = ColumnIndex
        Dim builders As New Hashtable()
        Dim rowIndices As New Dictionary(Of Long, List(Of Integer))()
        For i As Integer = FromRowIndex To ToRowIndex
          Dim ID As Long = CLng(Columns(IDColumnIndex)(i))
          Dim BOID As Long = CLng(Columns(BOIDColumnIndex)(i))
          ' Rows whose type is unknown to the configuration are left unchanged.
          If Portal.ConfigurationInfo.BusinessObjectInfos.Exists(BOID) Then
            Dim boinfo As Infos.BusinessObjectInfo = Portal.ConfigurationInfo.BusinessObjectInfos(BOID)
            ' AndAlso binds tighter than OrElse, so this reads as (type caches properties and has
            ' no cache filter) OrElse (item is cached).
            If boinfo.CachedProperties <> "" AndAlso boinfo.CacheFilter = "" OrElse Portal.Cache.IsCached(ID) Then
              Columns(Column)(i) = Portal.BusinessItemTextService.GetText(ID, Format)
            Else
              Dim builder As System.Text.StringBuilder
              If builders.ContainsKey(BOID) Then
                builder = builders.Item(BOID)
              Else
                builder = New System.Text.StringBuilder
                builders(BOID) = builder
              End If
              If builder.Length > 0 Then
                builder.Append(",")
              End If
              builder.Append(ID)
              ' One ID can appear in several rows; the dictionary maps each ID to all of them so a
              ' single result row can fill them all.
              If rowIndices.ContainsKey(ID) Then
                rowIndices(ID).Add(i)
              Else
                Dim rowIndexList As New List(Of Integer)
                rowIndexList.Add(i)
                rowIndices.Add(ID, rowIndexList)
              End If
            End If
          End If
        Next i
        If builders.Count > 0 Then
          Dim statements(builders.Count - 1) As String
          Dim index As Integer = 0
          For Each de As DictionaryEntry In builders
            Dim BOItemInfo As Infos.BusinessObjectInfo = Portal.ConfigurationInfo.BusinessObjectInfos(CLng(de.Key))
            Dim TextStatement As String = ""
            Dim DisplayNameStatement As String = ""
            ' Named formats are matched case-insensitively and map to the type's stored templates.
            ' Any other string is used verbatim as a custom template.
            Select Case Format.ToLower(System.Globalization.CultureInfo.InvariantCulture)
              Case "short"
                DisplayNameStatement = BOItemInfo.CacheDefaultFormatShort
              Case "long"
                DisplayNameStatement = BOItemInfo.CacheDefaultFormatLong
              Case "dropdown"
                DisplayNameStatement = BOItemInfo.CacheDefaultFormatDropDown
              Case "", "medium"
                DisplayNameStatement = BOItemInfo.CacheDefaultFormatMedium
              Case "picturename"
                DisplayNameStatement = BOItemInfo.CacheDefaultFormatPictureName()
              Case Else
                DisplayNameStatement = Format
            End Select
            If DisplayNameStatement <> "" Then
              ' The template becomes the body of a SQL string literal, so its single quotes are
              ' doubled first.
              DisplayNameStatement = Replace(DisplayNameStatement, "'", "''")
              If DisplayNameStatement.IndexOf("[{currentlanguage}]", StringComparison.InvariantCultureIgnoreCase) >= 0 Then
                ' Handles "[{Name[{currentlanguage}]}]": group 1 is "Name" and group 2 is the
                ' suffix after the language marker. With current language "03", the placeholder
                ' becomes Name03, wrapped in a CASE that falls back to Name01 when Name03 is null
                ' or empty. With language "01" no fallback is added.
                For Each match As Match In Regex.Matches(DisplayNameStatement, "\[{(\S*?)\[{currentlanguage}](\S*)}]", RegexOptions.IgnoreCase)
                  Dim countryTableName As String = "CONVERT(nvarchar(200)," & match.Groups(1).Value & Portal.User.CurrentLanguage & match.Groups(2).Value & ")"
                  Dim englishTableName As String = "CONVERT(nvarchar(200)," & match.Groups(1).Value & "01" & match.Groups(2).Value & ")"
                  If Portal.User.CurrentLanguage <> "01" Then
                    countryTableName = " CASE WHEN COALESCE(" & countryTableName & ",'')='' THEN " & englishTableName & " ELSE " & countryTableName & " END "
                  End If
                  DisplayNameStatement = Replace(DisplayNameStatement, match.Captures(0).Value, "'+" & countryTableName & "+'")
                Next
              End If
              ' Adjacent placeholders such as "[{A}][{B}]" are joined as
              ' A)+CONVERT(nvarchar(200),B first, so no empty literal is left between them.
              DisplayNameStatement = Replace(DisplayNameStatement, "}][{", ")+CONVERT(nvarchar(200),")
              ' Example: "[{Name}], [{City}]" becomes "''+CONVERT(nvarchar(200),Name)+',
              ' '+CONVERT(nvarchar(200),City)+''". The two trims below then strip the empty
              ' literals at both ends.
              DisplayNameStatement = "'" & Replace(Replace(DisplayNameStatement, "[{", "'+CONVERT(nvarchar(200),"), "}]", ")+'") & "'"
              If DisplayNameStatement.StartsWith("''+") Then
                DisplayNameStatement = DisplayNameStatement.Substring(3)
              End If
              If DisplayNameStatement.EndsWith("+''") Then
                DisplayNameStatement = DisplayNameStatement.Substring(0, DisplayNameStatement.Length - 3)
              End If
              Dim IDList As String = CType(de.Value, System.Text.StringBuilder).ToString

              Dim TablesStatement As String = ", " & DisplayNameStatement & " AS DisplayName FROM "
              Dim BOTables() As String = Split(BOItemInfo.Tables, ";")
              Dim WhereTables As String = ""
              Dim lastIDColumnEquals As String = ""
              ' With Tables "A;B", the first table's ID column (AID) is selected and filtered.
              ' Each further table is joined on its own ID column, giving "SELECT AID, expr AS
              ' DisplayName FROM A,B WHERE AID=BID AND AID IN (ids)".
              For t As Integer = 0 To BOTables.GetUpperBound(0)
                If t > 0 Then
                  TablesStatement &= ","
                  WhereTables &= lastIDColumnEquals & "=" & Portal.ConfigurationInfo.GetTableInfo(BOTables(t)).IDColumn & " AND "
                Else
                  lastIDColumnEquals = Portal.ConfigurationInfo.GetTableInfo(BOTables(t)).IDColumn
                  TablesStatement = lastIDColumnEquals & TablesStatement
                End If
                TablesStatement &= BOTables(t)
              Next t
              TextStatement = "SELECT " & TablesStatement & " WHERE " & WhereTables & lastIDColumnEquals & " IN (" & IDList & ")"
            End If
            ' An empty statement is still stored so that the statements array keeps one slot per
            ' business object type.
            statements(index) = TextStatement
            index += 1
          Next
          ' Each returned table has the ID in column 0 and the display text in column 1.
          Dim tables() As Table = Portal.GetTablesNoCacheUpdate(statements)
          For Each t As Table In tables
            If t IsNot Nothing Then
              For i As Integer = 0 To t.RowCount - 1
                Dim ID As Long = CLng(t.GetValue(i, 0))
                Dim col As ColumnStructure = Columns(Column)
                Dim rowIndexList As List(Of Integer) = rowIndices(ID)
                For Each rowIndex As Integer In rowIndexList
                  col(rowIndex) = t.GetValue(i, 1)
                Next
              Next
            End If
          Next
        End If
      Catch
      End Try
    End Sub

    ''' <summary>
    ''' Uses the parent column as the ID source and m_Parent2Index as the business object type
    ''' column.
    ''' </summary>
    Private Sub FullTranslate(ByVal Portal As Portal, _
                              Optional ByVal Format As String = "Medium")
      FullTranslate(Portal, m_Columns, m_ColumnIndex, m_ParentIndex, m_Parent2Index, m_FromRowIndex, m_ToRowIndex, Format)
    End Sub

    ''' <summary>
    ''' Uses the same translation-tree rule as TranslateNormal. IDs missing from the cache come back
    ''' as an ID-to-row map and are handed on together with the column's format.
    ''' </summary>
    Friend Sub TranslateFull()
      Dim IsTranslationTree As Boolean = m_Columns(m_ColumnIndex).Translation <> m_Columns(m_ParentIndex).Name
      Dim NotFound As Hashtable = TranslateFullInner(IsTranslationTree, True)
      ' Nothing means the inner pass failed and the range already holds "[error]".
      If NotFound IsNot Nothing AndAlso NotFound.Count > 0 Then
        'only when full translate
        GetNotFoundCacheItems(NotFound, m_Columns(m_ColumnIndex).TranslateFormat)
      End If
    End Sub

    ''' <summary>
    ''' Translates each row through the cache item directly, with no reuse of the previous row's
    ''' text. Items missing from the cache are collected in the returned map (ID to row index) when
    ''' FullTranslate is True. When it is False, the raw ID is written as the text instead.
    ''' </summary>
    Private Function TranslateFullInner(ByVal IsTranslationTree As Boolean, ByVal FullTranslate As Boolean) As Hashtable
      Dim NotFound As New Hashtable
      Dim Column As ColumnStructure = m_Columns(m_ColumnIndex)
      Dim currentTransTree As Cache.TranslationTree = Nothing
      If IsTranslationTree Then
        currentTransTree = Column.Portal.Cache.GetTranslationTree(Column.Translation)
      End If
      Dim Format As String = Column.TranslateFormat
      Dim ID As Long = 0

      For i As Integer = m_FromRowIndex To m_ToRowIndex
        Select Case m_Columns(m_ParentIndex).DataType
          Case BW2Global.DataTypeEnum.tInteger
            ID = m_Columns(m_ParentIndex).Storage.Integers(i)
          Case BW2Global.DataTypeEnum.tLong
            ID = m_Columns(m_ParentIndex).Storage.Longs(i)
          Case BW2Global.DataTypeEnum.tString
            ID = Column.Portal.ConfigurationInfo.GetIDFromGUID(m_Columns(m_ParentIndex).Storage.Strings(i))
        End Select
        Try
          If currentTransTree IsNot Nothing Then
            ID = currentTransTree.Translate(ID)
          End If
          Dim cacheItem As Cache.CacheItem = Column.Portal.m_Cache.GetCacheItem(ID)
          If ID = 0 Then
            Column.Storage.Strings(i) = ""
          Else
            ' A cache item whose ID is 0 means the cache holds no entry for this ID.
            If cacheItem.ID = 0 Then
              'cacheitem is not available
              If FullTranslate Then
                NotFound.Add(ID, i)
              Else
                Column.Storage.Strings(i) = ID
              End If
            Else
              Dim BOInfo As Infos.BusinessObjectInfo = Column.Portal.ConfigurationInfo.BusinessObjectInfos(cacheItem.BOID)
              Dim Text As String = ""
              If Not Column.Portal.m_Cache.CacheExists(ID) Then
                Text = ""
              Else
                ' Case-insensitive under Option Compare Text. "Medium" and "" both use the type's
                ' medium template, and unknown names are treated as a custom template.
                Select Case Format
                  Case "Short"
                    Text = Column.Portal.m_Cache.GetItemText(cacheItem, BOInfo, BOInfo.m_CacheDefaultFormatShort)
                  Case "Medium", ""
                    Text = Column.Portal.m_Cache.GetItemText(cacheItem, BOInfo, BOInfo.m_CacheDefaultFormatMedium)
                  Case "Long"
                    Text = Column.Portal.m_Cache.GetItemText(cacheItem, BOInfo, BOInfo.m_CacheDefaultFormatLong)
                  Case "DropDown"
                    Text = Column.Portal.m_Cache.GetItemText(cacheItem, BOInfo, BOInfo.CacheDefaultFormatDropDown)
                  Case "PictureName"
                    Text = GetPictureText(cacheItem, BOInfo)
                  Case Else
                    'custom format
                    Text = Column.Portal.m_Cache.GetItemText(cacheItem, BOInfo, Format)
                End Select
              End If
              Text = UpdateItemReadPictureText(Text, i)
              SetStorageValue(Column, i, Text)
            End If
          End If
        Catch
          'translating error
          SetStorageErrors(Column)
          ' After an error the range is already marked, and returning Nothing tells TranslateFull
          ' to skip the missing-item step.
          Return Nothing
        End Try
        SetStorageIsTranslated(Column, i)
      Next i
      Return NotFound
    End Function

    Private Sub GetNotFoundCacheItems(ByVal NotFound As Hashtable, ByVal Format As String)

    End Sub
  End Class
End Namespace
