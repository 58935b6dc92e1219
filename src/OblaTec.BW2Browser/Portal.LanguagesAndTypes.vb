' Gathers several Portal members: overloads that open business items through the application,
' accessors for two providers, and a background cache refresh. It also resolves user and portal
' languages and cultures, a holder for ID and GUID translation tables used around export, a dialog
' that deletes rows for chosen business objects, and small data holders for dependencies and
' cache-update field layouts. The language helpers chain together: TryGetUserSystemLanguageId
' reads a user registry value and turns it into an item ID. TryGetUserLanguageNumber reads that
' item's number from the cache, and TryGetUserLanguageId and TryGetUserCulture build on both,
' falling back to portal defaults and finally to InvariantCulture.
Imports System.Data.SqlClient
Imports System.Globalization
Imports System.IO
Imports System.Xml
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Database
Imports OblaTec.BW2Browser.Infos
Imports Nortavex.ObjectModel

Partial Public Class Portal
    Implements IDisposable

#Region " Open items "

    ''' <summary>
    ''' Returns Nothing instead of throwing when BOID is zero or not in the configured business
    ''' objects; otherwise the matching BusinessObjectInfo is handed to the application.
    ''' </summary>
    Public Function OpenItem(ByVal ID As Long, ByVal BOID As Long, Optional ByVal OpenStyle As BusinessItem.OpenStyle = BusinessItem.OpenStyle.Normal) As BusinessItem
        If BOID <> 0 AndAlso ConfigurationInfo.BusinessObjectInfos.Exists(BOID) Then
            Return Me.Application.OpenItem(ID, OpenStyle, ConfigurationInfo.BusinessObjectInfos(BOID))
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Unpacks the unique ID into its item ID and BOID, so the zero and unknown BOID rule of the
    ''' first overload applies here too.
    ''' </summary>
    Public Function OpenItem(ByVal uniqueId As ItemUniqueId, Optional ByVal openStyle As BusinessItem.OpenStyle = BusinessItem.OpenStyle.Normal) As BusinessItem
        Return OpenItem(uniqueId.Id, uniqueId.Boid, openStyle)
    End Function

    Public Function OpenItem(ByVal ID As Long, Optional ByVal OpenStyle As BusinessItem.OpenStyle = BusinessItem.OpenStyle.Normal, Optional ByVal boi As BusinessObjectInfo = Nothing) As BusinessItem
        Return Me.Application.OpenItem(ID, OpenStyle, boi)
    End Function

    Public Function OpenItem(ByVal itemGuid As String, Optional ByVal OpenStyle As BusinessItem.OpenStyle = BusinessItem.OpenStyle.Normal) As BusinessItem
        Return Me.Application.OpenItem(itemGuid, OpenStyle)
    End Function

    ''' <summary>
    ''' The request to skip security is honoured only for API users and administrators; for anyone
    ''' else it is forced back to False, so the start item opens the item with security checks on.
    ''' </summary>
    Public Function OpenItem(ByVal id As Long, ByVal OpenStyle As BusinessItem.OpenStyle, ByVal boi As BusinessObjectInfo, ByVal DontUseSecurity As Boolean) As BusinessItem
        If DontUseSecurity AndAlso Not User.IsAPIUser AndAlso Not User.IsAdmin Then
            DontUseSecurity = False
        End If
        Return Me.Application.StartItem.OpenItem(id, OpenStyle, Not DontUseSecurity, boi)
    End Function

#End Region
#Region " Providers "

    Public ReadOnly Property FileServer() As FileServer
        <DebuggerStepThrough()> Get
            Return m_fileServer
        End Get
    End Property

    Public ReadOnly Property AsyncGetTableProvider() As AsyncGetTableProvider
        <DebuggerStepThrough()> Get
            Return m_AsyncGetTableProvider
        End Get
    End Property

    ''' <summary>
    ''' Runs the cache update with no progress provider and swallows any exception, so a failed
    ''' background update never reaches the caller. When LogGetTables is set, the Finally block logs
    ''' the elapsed milliseconds whether or not the update succeeded.
    ''' </summary>
    Friend Sub DoAsyncCacheUpdate(ByVal t As Tools.Table, ByVal cacheVersion As Long)
        Dim start As DateTime
        Try
            If LogGetTables Then
                start = DateTime.Now
            End If
            UpdateCache(t, cacheVersion, CType(Nothing, IProgressBarProvider))
        Catch ex As Exception
        Finally
            If LogGetTables Then
                Dim finish As DateTime = DateTime.Now
                Trace.LogTiming(Format(finish, "HH:mm:ss.ffff") & " DoAsyncCacheUpdate Sync", CInt(finish.Subtract(start).TotalMilliseconds))
            End If
        End Try
    End Sub

#End Region
#Region " Languages and cultures "

    ''' <summary>
    ''' Returns 0 when the user has no system language, when the cached text is not an integer, or
    ''' when any lookup throws. TryParse leaves languageNumber at 0 on failure.
    ''' </summary>
    Public Function TryGetUserLanguageNumber(ByVal userId As Long) As Integer
        Dim languageNumber As Integer = 0
        Try
            Dim systemLanguageId As Long = TryGetUserSystemLanguageId(userId)
            If systemLanguageId <> 0 Then
                Integer.TryParse(Me.Cache.GetItemText(systemLanguageId, SystemLanguageLanguageNumberCacheFormat), languageNumber)
            End If
        Catch ex As Exception
            languageNumber = 0
        End Try
        Return languageNumber
    End Function

    ''' <summary>
    ''' A zero user ID is rejected with ArgumentException before the Try, so it reaches the caller.
    ''' A missing registry value or any later failure gives 0 instead.
    ''' </summary>
    Public Function TryGetUserSystemLanguageId(ByVal userId As Long) As Long
        If userId = 0 Then
            Throw New ArgumentException("userId")
        End If
        Dim systemLanguageId As Long
        Try
            Dim languageGuid As String = GetUserRegistryEntryValue("8282724a-202c-46f2-a004-e62514a93dee", userId)
            If String.IsNullOrEmpty(languageGuid) Then
                Return 0
            End If
            systemLanguageId = GetItemIDbyGUID(languageGuid)
        Catch ex As Exception
            systemLanguageId = 0
        End Try
        Return systemLanguageId
    End Function

    ''' <summary>
    ''' Maps the user's language number to the matching language item. A number of 0 makes
    ''' ConvertLanguageNumberToLanguageId return 0 without touching the cache.
    ''' </summary>
    Public Function TryGetUserLanguageId(ByVal userId As Long) As Long
        Dim languageId As Long
        Dim languageNumber As Integer = TryGetUserLanguageNumber(userId)
        Try
            languageId = ConvertLanguageNumberToLanguageId(languageNumber)
        Catch ex As Exception
            languageId = 0
        End Try
        Return languageId
    End Function

    ''' <summary>
    ''' Tries the culture code cached on the user's system language first. If that is empty, or is
    ''' identical to the format string itself, the code comes from the language number instead. A
    ''' code that CreateSpecificCulture rejects ends in InvariantCulture.
    ''' </summary>
    Public Function TryGetUserCulture(ByVal userId As Long) As CultureInfo
        Dim cultureCode As String = Nothing
        Dim systemLanguageId As Long = TryGetUserSystemLanguageId(userId)
        If systemLanguageId <> 0 Then
            Dim code As String = Me.Cache.GetItemText(systemLanguageId, SystemLanguageCultureCodeCacheFormat)
            If Not String.IsNullOrEmpty(code) AndAlso String.Compare(SystemLanguageCultureCodeCacheFormat, code) <> 0 Then
                cultureCode = code
            End If
        End If
        If String.IsNullOrEmpty(cultureCode) Then
            Dim languageNumber As Integer = TryGetUserLanguageNumber(userId)
            cultureCode = GetLanguageCultureCode(languageNumber)
        End If
        If Not String.IsNullOrEmpty(cultureCode) Then
            Try
                Return CultureInfo.CreateSpecificCulture(cultureCode)
            Catch ex As Exception
            End Try
        End If
        Return CultureInfo.InvariantCulture
    End Function

    ''' <summary>
    ''' A language number of 0 is replaced by the portal's number. Any number outside 1 to 6,
    ''' including a portal number that is also 0, gives "en". For example, 3 gives "fr" and 9 gives
    ''' "en".
    ''' </summary>
    Public Function GetLanguageCultureCode(ByVal languageNumber As Integer) As String
        If languageNumber = 0 Then
            languageNumber = TryGetPortalLanguageNumber()
        End If
        Select Case languageNumber
            Case 1
                Return "en"
            Case 2
                Return "de"
            Case 3
                Return "fr"
            Case 4
                Return "it"
            Case 5
                Return "es"
            Case 6
                Return "pt"
            Case Else
                Return "en"
        End Select
    End Function

    Public Function GetLanguageCulture(ByVal languageNumber As Integer) As CultureInfo
        Return ConvertLanguageIdAndCountryIdToCulture(ConvertLanguageNumberToLanguageId(languageNumber), 0)
    End Function

    ''' <summary>
    ''' Inverse of GetLanguageCultureCode, keyed on the two-letter ISO name, so "de-CH" gives 2.
    ''' Unknown languages map to 1, the same fallback as "en".
    ''' </summary>
    Public Function GetLanguageNumberByCulture(ByVal cultureInfo As CultureInfo) As Integer
        Select Case cultureInfo.TwoLetterISOLanguageName
            Case "en"
                Return 1
            Case "de"
                Return 2
            Case "fr"
                Return 3
            Case "it"
                Return 4
            Case "es"
                Return 5
            Case "pt"
                Return 6
            Case Else
                Return 1
        End Select
    End Function

    ''' <summary>
    ''' Scans every cached item of the language type and returns the first whose name parses to the
    ''' requested number. It returns 0 when nothing matches or when the number is 0.
    ''' </summary>
    Public Function ConvertLanguageNumberToLanguageId(ByVal languageNumber As Integer) As Long
        If languageNumber = 0 Then
            Return 0
        End If
        Dim number As Integer = 0
        For Each languageId As Long In Me.Cache.GetCachedIDs("0c4ab787-2c1e-4a17-a708-9af64a2cb712")
            Dim text As String = Me.Cache.GetItemText(languageId, "[{Dimension_Name}]")
            If Not String.IsNullOrEmpty(text) AndAlso Integer.TryParse(text, number) AndAlso number = languageNumber Then
                Return languageId
            End If
        Next
        Return 0
    End Function

    ''' <summary>
    ''' Unlike the TryParse used elsewhere, Convert.ToInt32 throws on a non-numeric name, so callers
    ''' see a FormatException rather than 0 in that case.
    ''' </summary>
    Public Function ConvertLanguageIdToLanguageNumber(ByVal languageId As Long) As Integer
        If languageId = 0 Then
            Return 0
        End If
        Dim text As String = Me.Cache.GetItemText(languageId, "[{Dimension_Name}]")
        If String.IsNullOrEmpty(text) Then
            Return 0
        End If
        Return Convert.ToInt32(text)
    End Function

    ''' <summary>
    ''' Reads the portal's default language item and parses its cached name. Returns 0 when the name
    ''' is not an integer.
    ''' </summary>
    Public Function TryGetPortalLanguageNumber() As Integer
        Dim languageId As Long = ItemDefaultValues.GetItemDefaultValue("0c4ab787-2c1e-4a17-a708-9af64a2cb712")
        Dim text As String = Me.Cache.GetItemText(languageId, "[{Dimension_Name}]")
        Dim languageNumber As Integer = 0
        If Not Integer.TryParse(text, languageNumber) Then
            Return 0
        End If
        Return languageNumber
    End Function

    ''' <summary>
    ''' Builds the culture from the language item's custom code, or from its number when that code
    ''' is empty. For example, a language named "2" with no code and a country coded "CH" yields
    ''' CreateSpecificCulture("de-CH").
    ''' </summary>
    Public Function ConvertLanguageIdAndCountryIdToCulture(ByVal languageId As Long, ByVal countryId As Long) As CultureInfo
        If languageId = 0 Then
            Return CultureInfo.InvariantCulture
        End If
        Dim languageNumberText As String = Me.Cache.GetItemText(languageId, "[{Dimension_Name}]")
        Dim cultureCode As String = Me.Cache.GetItemText(languageId, "[{Dimension_CustomVarchar02}]")
        Dim languageNumber As Integer = 0
        If Not Integer.TryParse(languageNumberText, languageNumber) Then
            Return CultureInfo.InvariantCulture
        End If
        If String.IsNullOrEmpty(cultureCode) Then
            cultureCode = GetLanguageCultureCode(languageNumber)
        End If
        ' A country code of any length other than two falls through to the language-only culture.
        ' Any exception while reading the country code or creating the combined culture returns
        ' InvariantCulture directly, without trying the language-only culture.
        If countryId <> 0 Then
            Try
                Dim countryCode As String = Me.Cache.GetItemText(countryId, "[{Dimension_Code}]")
                If countryCode.Length = 2 Then
                    Return CultureInfo.CreateSpecificCulture(cultureCode & "-" & countryCode)
                End If
            Catch ex As Exception
                Return CultureInfo.InvariantCulture
            End Try
        End If
        Try
            Return CultureInfo.CreateSpecificCulture(cultureCode)
        Catch ex As Exception
            Return CultureInfo.InvariantCulture
        End Try
    End Function

    ''' <summary>
    ''' Combines the portal's default language and default country items, so a missing default
    ''' language yields InvariantCulture.
    ''' </summary>
    Public Function GetPortalCulture() As CultureInfo
        Return ConvertLanguageIdAndCountryIdToCulture(ItemDefaultValues.GetItemDefaultValue("0c4ab787-2c1e-4a17-a708-9af64a2cb712"), ItemDefaultValues.GetItemDefaultValue("549d7654-12aa-4cf0-8092-617f004ae4f2"))
    End Function

#End Region
#Region " Item Translatorclass "

    ''' <summary>
    ''' Holds the lookup tables used to swap item IDs for GUIDs. ReplaceIDByGuid maps an ID to a
    ''' GUID and ResolveGuidToID maps the other way. Subscribers receive the table and this instance
    ''' through BeforeExport. CustomData is free storage for those handlers.
    ''' </summary>
    Public Class ItemTranslatorInfo

        ''' <summary>
        ''' Setting a GUID for an ID drops any cached GUID-to-ID resolution for that GUID, so a
        ''' later lookup cannot return a stale ID. An empty GUID removes the ID's mapping;
        ''' Hashtable.Remove ignores absent keys.
        ''' </summary>
        Public Sub AddTranslateIDToGuid(ByVal id As Long, ByVal itemGuid As String)
            If itemGuid = "" Then
                ReplaceIDByGuid.Remove(id)
            Else
                ReplaceIDByGuid(id) = itemGuid
                If ResolveGuidToID.ContainsKey(itemGuid) Then
                    ResolveGuidToID.Remove(itemGuid)
                End If
            End If
        End Sub

        ''' <summary>
        ''' Does the same as AddTranslateIDToGuid but also records the pair in ReplaceIDByNewGuid,
        ''' so this ID can later be told apart from one mapped to an existing GUID. An empty GUID
        ''' clears both tables.
        ''' </summary>
        Public Sub AddTranslateIDToNewItemGuid(ByVal id As Long, ByVal itemGuid As String)
            If itemGuid = "" Then
                ReplaceIDByGuid.Remove(id)
                ReplaceIDByNewGuid.Remove(id)
            Else
                ReplaceIDByGuid(id) = itemGuid
                ReplaceIDByNewGuid(id) = itemGuid
                If ResolveGuidToID.ContainsKey(itemGuid) Then
                    ResolveGuidToID.Remove(itemGuid)
                End If
            End If
        End Sub

        Public ReplaceIDByGuid As New Hashtable
        Public ResolveGuidToID As New Hashtable
        Public ResolveIDToBOID As New Hashtable
        Public ReplaceIDByNewGuid As New Hashtable

        Public Event BeforeExport(ByVal t As Tools.Table, ByVal iti As ItemTranslatorInfo)

        Friend Sub RaiseBeforeExport(ByVal t As Tools.Table)
            RaiseEvent BeforeExport(t, Me)
        End Sub

        Public ReadOnly CustomData As New Hashtable

        Private m_ExportAsNewItems As Boolean = False

        Public Property ExportAsNewItems() As Boolean
            Get
                Return m_ExportAsNewItems
            End Get
            Set(ByVal Value As Boolean)
                m_ExportAsNewItems = Value
            End Set
        End Property
    End Class

#End Region
#Region " Conflict class "

    ''' <summary>
    ''' Lists business objects as checkable entries. m_bois and m_list.Items are parallel: index i
    ''' in one always refers to the same object in the other, and both Add and OnDelete keep them in
    ''' step.
    ''' </summary>
    Private Class ConflictForm
        Inherits Form
        Private m_errorform As New Form
        Private m_list As New CheckedListBox
        Private WithEvents m_deleteButton As New System.Windows.Forms.Button
        Private WithEvents m_detailButton As New System.Windows.Forms.Button
        Private WithEvents m_cancelButton As New System.Windows.Forms.Button
        Private m_portal As Portal
        Friend Details As String = ""

        Public Sub New(ByVal portal As Portal)
            m_portal = portal
            Me.Text = "Finding conflicts"
            Me.ClientSize = New System.Drawing.Size(220, 220)

            m_list.Location = New System.Drawing.Point(10, 10)
            m_list.Size = New System.Drawing.Size(200, 180)
            m_list.Anchor = AnchorStyles.Left Or AnchorStyles.Top Or AnchorStyles.Right Or AnchorStyles.Bottom

            m_deleteButton.Text = "Delete"
            m_deleteButton.Location = New System.Drawing.Point(10, 190)
            m_deleteButton.Size = New System.Drawing.Size(60, 20)
            m_deleteButton.Anchor = AnchorStyles.Right Or AnchorStyles.Bottom

            m_detailButton.Text = "Save..."
            m_detailButton.Location = New System.Drawing.Point(80, 190)
            m_detailButton.Size = New System.Drawing.Size(60, 20)
            m_detailButton.Anchor = AnchorStyles.Right Or AnchorStyles.Bottom
            m_detailButton.Enabled = True

            m_cancelButton.Text = "Cancel"
            m_cancelButton.Location = New System.Drawing.Point(150, 190)
            m_cancelButton.Size = New System.Drawing.Size(60, 20)
            m_cancelButton.Anchor = AnchorStyles.Right Or AnchorStyles.Bottom

            Me.Controls.Add(m_list)
            Me.Controls.Add(m_cancelButton)
            Me.Controls.Add(m_detailButton)
            Me.Controls.Add(m_deleteButton)
            Me.CancelButton = m_cancelButton
            m_list.ThreeDCheckBoxes = True
            m_list.CheckOnClick = True
            Me.StartPosition = FormStartPosition.CenterScreen
        End Sub

        Public Sub Add(ByVal boi As BusinessObjectInfo)
            m_bois.Add(boi)
            m_list.Items.Add(boi.CurrentCaption)
        End Sub

        Private m_bois As New ArrayList

        Private Sub m_deleteButton_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles m_deleteButton.Click
            Try
                ' Any failure, including one from Execute, is shown to the user. Because the list is trimmed
                ' only after Execute, the checked items then stay in the list.
                OnDelete()
            Catch ex As Exception
                MsgBox(ex.Message, MsgBoxStyle.Exclamation)
            End Try
        End Sub

        ''' <summary>
        ''' Copies the checked objects first so the list can be trimmed after the script runs. All
        ''' deletes for every selected object go into one script, run inside a single transaction.
        ''' </summary>
        Private Sub OnDelete()
            Dim boiList As New ArrayList
            Dim i As Integer
            For i = 0 To m_list.CheckedIndices.Count - 1
                Dim index As Integer = m_list.CheckedIndices(i)
                boiList.Add(m_bois(index))
            Next

            ' Delete selected items.
            Using script As DBScript = CType(m_portal.Application.CreateDBScript(), DBScript)
                ' The transaction is committed when Execute runs, and the command timeout and
                ' script timeout are both raised for long deletes.
                script.AddBeginTransaction()
                script.AddCommitAllTransactionsOnExecute()
                script.AddCommandTimeout(900000)
                script.Timeout += 900000
                For Each boi As BusinessObjectInfo In boiList
                    ' Moves tbw2Items to the front of the table list. If it is absent, the list
                    ' grows by one, the old first table moves to the end and tbw2Items takes slot
                    ' 0. For example, "A;B" becomes "tbw2Items;B;A", and "A;tbw2Items;B" becomes
                    ' "tbw2Items;A;B".
                    Dim tables As String() = Split(boi.Tables, ";")
                    Dim table As Integer
                    For table = 0 To tables.GetUpperBound(0)
                        If tables(table) = "tbw2Items" Then Exit For
                    Next
                    ' After a For loop runs to completion without Exit For, the counter equals the
                    ' upper bound plus one, that is tables.Length. This is how "not found" is
                    ' detected.
                    If table = tables.Length Then
                        ReDim Preserve tables(tables.Length)
                        tables(tables.GetUpperBound(0)) = tables(0)
                        tables(0) = "tbw2Items"
                    ElseIf table > 0 Then
                        tables(table) = tables(0)
                        tables(0) = "tbw2Items"
                    End If

                    Dim prefix As String = CType(boi.ID, String) & "."

                    ' Arrange the tables in the right order for deleting, parent first, children last.
                    Dim table_name As String = tables(0)

                    Dim id As String = m_portal.ConfigurationInfo.GetTableInfo(table_name).Prefix & "ID"
                    Dim Where As String = m_portal.ConfigurationInfo.GetTableInfo(table_name).Prefix & "BOID=" & CType(boi.ID, String)
                    Dim from As String = " FROM " & table_name
                    Dim select_stmt As String = "SELECT " & id & " AS ID"
                    ' The SELECT chains INNER JOINs from each table's ID column to the next
                    ' table's IDColumn and filters every table on this BOID. It therefore yields
                    ' only the IDs present in all of the object's tables. For BOID 7 with tables
                    ' tbw2Items and T1, it joins T1 to tbw2Items and requires both BOID columns to
                    ' equal 7.
                    Dim WhereTable = Where
                    For table = 1 To tables.GetUpperBound(0)
                        Dim dti As DatabaseTableInfo = m_portal.ConfigurationInfo.GetTableInfo(tables(table))
                        Dim _id As String = dti.IDColumn
                        Dim _where As String = dti.BOIDColumn & "=" & CType(boi.ID, String)
                        from += " INNER JOIN " & tables(table) & " ON " & id & "=" & _id
                        WhereTable += " AND " & _where
                        id = _id
                        table_name = tables(table)
                    Next
                    from += " WHERE " & WhereTable
                    select_stmt += from

                    ' For each table, deletes the rows of this BOID whose ID is not in the joined
                    ' set, meaning rows that lack a counterpart in at least one of the object's
                    ' tables.
                    For table = 0 To tables.GetUpperBound(0)
                        Dim sql As String
                        Dim dti As DatabaseTableInfo = m_portal.ConfigurationInfo.GetTableInfo(tables(table))
                        sql = "DELETE FROM " & tables(table) & " WHERE " & dti.BOIDColumn & " = " & CType(boi.ID, String) & " AND NOT " & dti.IDColumn & " IN (" & select_stmt & ")"
                        script.AddSQL(sql)
                    Next
                Next
                script.Execute()
            End Using

            ' Walks backwards so that RemoveAt does not shift indices still to be visited, and
            ' removes from both parallel lists at the same index. This runs only after Execute
            ' succeeds.
            For i = m_list.Items.Count - 1 To 0 Step -1
                If m_list.GetItemChecked(i) Then
                    m_list.Items.RemoveAt(i)
                    m_bois.RemoveAt(i)
                End If
            Next
            ' The dialog closes itself once no business objects remain.
            If m_bois.Count = 0 Then
                Me.Close()
            End If
        End Sub

        Private Sub m_cancelButton_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles m_cancelButton.Click
            Try
                Me.Close()
            Catch
            End Try
        End Sub

        ''' <summary>
        ''' Writes Details as UTF-8 to a fixed file name, overwriting any earlier file through
        ''' FileMode.Create. DataPath is joined without a separator, so it must already end with
        ''' one. The path is quoted for Notepad so that spaces in it survive.
        ''' </summary>
        Private Sub m_detailButton_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles m_detailButton.Click
            Try
                Dim s As String = m_portal.Application.DataPath & "Conflicting_summary.txt"
                Using fs As New FileStream(s, FileMode.Create, FileAccess.Write)
                    Using writer As New StreamWriter(fs, System.Text.Encoding.UTF8)
                        writer.WriteLine(Details)
                    End Using
                End Using
                If MsgBox("Details saved to " & s & "." & _
                  vbNewLine & "Open it now?", MsgBoxStyle.YesNo Or MsgBoxStyle.Question) = MsgBoxResult.Yes Then
                    System.Diagnostics.Process.Start("Notepad", ControlChars.Quote & s & ControlChars.Quote)
                End If
            Catch ex As Exception
                MsgBox(ex.Message, MsgBoxStyle.Exclamation)
            End Try
        End Sub
    End Class
#End Region
#Region " Structures (Dependency and ResolveStruct)"

    ''' <summary>
    ''' A plain pair of parent and child IDs. As a structure, it is copied by value.
    ''' </summary>
    Public Structure Dependency
        Public Parent As Long, Child As Long
        Public Sub New(ByVal parent As Long, ByVal child As Long)
            Me.Parent = parent
            Me.Child = child
        End Sub
    End Structure

    ''' <summary>
    ''' Groups a parent business object with the parent and child GUIDs and the field and table that
    ''' link them.
    ''' </summary>
    Private Class ResolveStruct
        Public BOI As BusinessObjectInfo
        Public ChildGuid As String
        Public ParentGuid As String
        Public Field As String
        Public Table As String
        Public Sub New(ByVal ParentBOI As BusinessObjectInfo, ByVal ParentGuid As String, ByVal ChildGuid As String, ByVal field As String, ByVal table As String)
            BOI = ParentBOI
            Me.ParentGuid = ParentGuid
            Me.ChildGuid = ChildGuid
            Me.Field = field
            Me.Table = table
        End Sub
    End Class

#End Region

    Partial Friend Class CacheUpdateStruct
        ''' <summary>
        ''' Counts the fields that take part in the layout. It is not always equal to
        ''' real_fields.Count, because AddEmptyField counts a field without adding a name, and
        ''' translation fields add a name each time but count only when j is 0.
        ''' </summary>
        Friend fieldcount As Integer = 0
        ''' <summary>
        ''' field_ix and field_prop are parallel: every Add method appends one index and one
        ''' property name, so entry k of each describes the same file column.
        ''' </summary>
        Friend field_ix As New ArrayList
        Friend field_prop As New ArrayList
        Friend field_props As New Hashtable
        Friend field_propsix As New Hashtable
        Friend real_fields As New ArrayList
        ''' <summary>
        ''' Holds one past the highest file column index recorded. For example, fields added at
        ''' indices 0, 4 and 2 give 5.
        ''' </summary>
        Friend fc As Integer = 0 ' file fieldcount

        ''' <summary>
        ''' Only the first translation, where j is 0, raises fieldcount and fc. For example, adding
        ''' ("X", 0, 3) then ("X", 1, 4) counts one field and leaves fc at 4 even though index 4 is
        ''' recorded.
        ''' </summary>
        Friend Sub AddTranslationField(ByVal name As String, ByVal j As Integer, ByVal i As Integer)
            If j = 0 Then fieldcount += 1 : fc = Math.Max(i + 1, fc)
            field_ix.Add(i)
            field_prop.Add(name)
            real_fields.Add(name)
        End Sub

        ''' <summary>
        ''' The display name goes to field_prop, while real_fields receives the SQL name, so the two
        ''' lists can hold different text for the same field.
        ''' </summary>
        Friend Sub AddCaptionField(ByVal name As String, ByVal sqlname As String, ByVal i As Integer)
            field_ix.Add(i)
            field_prop.Add(name)
            real_fields.Add(sqlname)
            fieldcount += 1 : fc = Math.Max(i + 1, fc)
        End Sub

        ''' <summary>
        ''' Groups sub-properties under a main property. The first sighting of mainprop counts one
        ''' field, adds it to real_fields and creates its two lists. Every call then appends the
        ''' sub-property and its index to those lists and to the flat parallel lists.
        ''' </summary>
        Friend Sub AddStreamField(ByVal mainprop As String, ByVal prop As String, ByVal i As Integer)
            If field_props.ContainsKey(mainprop) Then
                real_fields.IndexOf(mainprop)
            Else
                fieldcount += 1
                real_fields.Add(mainprop)
                field_props(mainprop) = New ArrayList
                field_propsix(mainprop) = New ArrayList
            End If

            CType(field_props(mainprop), ArrayList).Add(prop)
            CType(field_propsix(mainprop), ArrayList).Add(i)
            field_ix.Add(i)
            field_prop.Add(prop)
            fc = Math.Max(i + 1, fc)
        End Sub

        Friend Sub AddField(ByVal name As String, ByVal i As Integer)
            field_ix.Add(i)
            field_prop.Add(name)
            real_fields.Add(name)
            fieldcount += 1 : fc = Math.Max(i + 1, fc)
        End Sub

        ''' <summary>
        ''' Records a column index and name and counts the field, but adds nothing to real_fields.
        ''' </summary>
        Friend Sub AddEmptyField(ByVal name As String, ByVal i As Integer)
            field_ix.Add(i)
            field_prop.Add(name)
            fieldcount += 1 : fc = Math.Max(i + 1, fc)
        End Sub
    End Class
End Class
