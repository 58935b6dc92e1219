' Provides three maintenance routines on the Portal that scan the database and repair or report on
' it. RegenerateMutations asks a registered IRegenerateMutationService to count outstanding
' mutation work, shows the counts, and on confirmation regenerates mutations and then refreshes
' the cache. FindConflicts and FindConflictsAndDelete make one pass over every business object to
' queue row-count queries for each of its tables and for their full join. They then compare the
' counts and report each business object whose counts disagree, either to text files in the data
' folder or through a ConflictForm. RegenerateContentTypeProperties reads phone, fax, cell phone,
' normal and email property values and rebuilds the tbw2PhoneNumbers and tbw2EmailAddresses lookup
' tables from them in one transaction.
Imports OblaTec.BW2Browser.ArtikelNummerPlugin
Imports OblaTec.BW2Browser.ArtikelNummererInterface
Imports OblaTec.BW2Browser.DebitorNummerPlugin
Imports OblaTec.BW2Browser.Database
Imports OblaTec.BW2Browser.FahrzeugTypNummerPlugin
Imports OblaTec.BW2Browser.GarantieNummerPlugin
Imports OblaTec.BW2Browser.Infos
Imports OblaTec.BW2Browser.KreditorNummerPlugin
Imports OblaTec.BW2Browser.Quotations
Imports OblaTec.BW2Browser.QuotationFileExportInterface
Imports OblaTec.BW2Browser.SeriennummerPlugin
Imports OblaTec.BW2Browser.Staff
Imports OblaTec.BW2Browser.Tools
Imports System.Collections.Specialized
Imports Nortavex


Partial Public Class Portal
    Implements IDisposable


#Region "Regenerate mutations..."

    ''' <summary>
    ''' Shows the scan counts to the user and regenerates only when at least one count is non-zero
    ''' and the user answers Yes. The status bar stays visible for the whole run and is hidden again
    ''' in the outer Finally.
    ''' </summary>
    Public Sub RegenerateMutations()
        Application.StatusProgressVisible = True
        Application.StatusProgressText = "Scanning Database..."
        Application.StatusProgressPercent = 20

        ' The service is resolved outside the Try, so the Finally below only covers the work that
        ' follows the lookup.
        Dim iService As IRegenerateMutationService = ContainerFactory.GetItem(Of IRegenerateMutationService)(Nothing)

        Try

            Application.Hourglass()

            Dim MutationData As MutatationScanningData = iService.ScanningDatabase()


            Dim Buttons As MsgBoxStyle = MsgBoxStyle.Information
            Dim Result As MsgBoxResult = MsgBoxResult.Ok
            Dim Text As String = ""

            ' When every count is zero, the box stays a plain information box whose expected
            ' answer is Ok. Otherwise it becomes a Yes/No question whose expected answer is Yes.
            If (MutationData.TotalDeleteMutationCount + MutationData.MutationBoidCount + MutationData.MutationBoidsCacheRelevantCount + MutationData.DeletedItemsCount) > 0 Then
                Buttons = MsgBoxStyle.YesNo Or MsgBoxStyle.Question
                Result = MsgBoxResult.Yes
                Text = "Do you want to clean up?"
            End If

            Application.StatusProgressPercent = 60

            Dim DoCleanUp As Boolean = False

            Try

                ' The hourglass is dropped while the modal box waits for the user and is restored
                ' in the inner Finally, whatever the answer.
                Application.EndHourglass()

                If MsgBox("Mutations to create without cache: " & MutationData.MutationBoidCount & vbCrLf & _
                            "Mutations to create cache related: " & MutationData.MutationBoidsCacheRelevantCount & vbCrLf & _
                            "Mutations to delete: " & MutationData.TotalDeleteMutationCount & vbCrLf & _
                            "Invalid items (deleted BO): " & MutationData.DeletedItemsCount & vbCrLf & _
                            Text, Buttons) = Result Then
                    ' The sum is tested again because in the nothing-to-do case the expected
                    ' result is Ok, and clicking Ok must not start a cleanup.
                    If (MutationData.TotalDeleteMutationCount + MutationData.MutationBoidCount + MutationData.MutationBoidsCacheRelevantCount + MutationData.DeletedItemsCount) > 0 Then
                        DoCleanUp = True
                    End If
                End If

            Finally
                Application.Hourglass()
            End Try

            If DoCleanUp Then
                Application.StatusProgressText = "Updating Database..."

                ' An empty progress callback is passed, so the service reports no step progress to
                ' the status bar.
                iService.RegenerateMutations(Sub(a)
                                             End Sub, Nothing)

                ' The cache is refreshed after regeneration with no progress provider and -1 as
                ' its second argument.
                UpdateCache(CType(Nothing, IProgressBarProvider), -1)

            End If

        Finally

            ' Runs even when the scan or the regeneration throws, so the cursor and the status bar
            ' are always reset.
            Application.EndHourglass()

            Application.StatusProgressVisible = False
        End Try

    End Sub

#End Region

#Region "Find conflicting joined rows..."

    ''' <summary>
    ''' Reports business objects whose tables hold different numbers of rows than their inner join.
    ''' The first script collects the counts, and the comparison pass queues one ID query per broken
    ''' object into a second script. That script runs only if the user chooses to save the details
    ''' to Conflicting_idlist.txt and Conflicting_summary.txt.
    ''' </summary>
    Public Sub FindConflicts()
        Application.StatusProgressVisible = True
        Try

            Dim Bobenum As IEnumerator = ConfigurationInfo.BusinessObjectInfos.GetEnumerator
            Dim UniqueNameTableList As New ArrayList
            Dim BrokenBoidsList As New ArrayList
            Dim CounterID As String
            Dim WhereTableList As New Hashtable
            Dim TableList As New Hashtable
            Dim iResultSet As ResultSet
            Dim ResultTable As Tools.Table

            Using DBScript As DBScript = Application.CreateDBScript
                Dim i As Integer
                ' First pass: each business object that has tables adds its per-table count
                ' queries and one join count query to a single batch. The progress bar moves from
                ' 0 to 30 percent during this pass.
                While Bobenum.MoveNext
                    Application.StatusProgressPercent = 30.0F * i / ConfigurationInfo.BusinessObjectInfos.Count
                    Dim Bo As BusinessObjectInfo = Bobenum.Current
                    If Bo Is Nothing Then Exit While

                    If Not Bo.Tables = "" Then

                        Application.StatusProgressText = "Scanning " & Bo.CurrentCaption
                        ' Bo.Tables is a semicolon-separated list, and the reordering below always
                        ' puts tbw2Items at index 0.
                        Dim TableNames() As String = Split(Bo.Tables, ";")

                        'Let tbw2items be key table, if necessary!
                        Dim TableNumber As Integer
                        For TableNumber = 0 To TableNames.GetUpperBound(0)
                            If TableNames(TableNumber) = "tbw2Items" Then Exit For
                        Next TableNumber

                        ' If tbw2Items is not found, the loop ends with TableNumber equal to
                        ' Length. The array then grows by one, the old first table moves to the
                        ' end and tbw2Items takes index 0, so "A;B" becomes tbw2Items, B, A. If it
                        ' is found at index k>0, it swaps with index 0, so "A;tbw2Items;B" becomes
                        ' tbw2Items, A, B.
                        If TableNumber = TableNames.Length Then
                            ReDim Preserve TableNames(TableNames.Length)
                            TableNames(TableNames.GetUpperBound(0)) = TableNames(0)
                            TableNames(0) = "tbw2Items"
                        ElseIf TableNumber > 0 Then
                            TableNames(TableNumber) = TableNames(0)
                            TableNames(0) = "tbw2Items"
                        End If

                        ' Result keys are "<BOID>.<n>" for the count of table n, "<BOID>.join" for
                        ' the joined count and "<BOID>.items" for the conflicting IDs.
                        CounterID = Bo.ID & "."

                        ' The reordered table list is kept per business object ID so the
                        ' comparison pass uses the same index order as the result keys.
                        TableList.Add(Bo.ID, TableNames)

                        Dim FirstTable As String
                        Dim joinTableID As String
                        FirstTable = TableNames(0)
                        ' In this method the ID and BOID column names are built from the table
                        ' prefix plus "ID" or "BOID".
                        joinTableID = ConfigurationInfo.GetTableInfo(FirstTable).Prefix & "ID"
                        Dim JoinWheres As String = ConfigurationInfo.GetTableInfo(FirstTable).Prefix & "BOID=" & Bo.ID
                        Dim JoinSQL As String = " FROM " & FirstTable

                        DBScript.AddSelectIgnoreException(CounterID & "0", "SELECT COUNT(*) FROM " & FirstTable & " WHERE " & JoinWheres)

                        For TableNumber = 1 To TableNames.GetUpperBound(0)
                            Dim newjoinTableID As String = ConfigurationInfo.GetTableInfo(TableNames(TableNumber)).Prefix & "ID"
                            Dim WhereBOID As String = ConfigurationInfo.GetTableInfo(TableNames(TableNumber)).Prefix & "BOID=" & Bo.ID
                            ' Each table is joined to the previous one on their ID columns. For
                            ' three tables this gives FROM T0 INNER JOIN T1 ON T0ID=T1ID INNER
                            ' JOIN T2 ON T1ID=T2ID.
                            JoinSQL &= " INNER JOIN " & TableNames(TableNumber) & " ON " & joinTableID & "=" & newjoinTableID
                            DBScript.AddSelectIgnoreException(CounterID & TableNumber, "SELECT COUNT(*) FROM " & TableNames(TableNumber) & " WHERE " & WhereBOID)

                            joinTableID = newjoinTableID
                            FirstTable = TableNames(TableNumber)
                        Next

                        ' Only the FROM/JOIN part is stored, so the comparison pass can reuse it
                        ' as a subquery that yields the item IDs present in every table.
                        WhereTableList.Add(Bo.ID, JoinSQL)

                        ' The joined count is filtered only by the key table's BOID, while each
                        ' per-table count is filtered by that table's own BOID.
                        JoinSQL = "SELECT COUNT(*)" & JoinSQL & " WHERE " & JoinWheres
                        DBScript.AddSelectIgnoreException(CounterID & "join", JoinSQL)

                    End If

                    i += 1
                    Application.DoEvents(False)
                End While

                Application.StatusProgressText = "Requesting Database..."
                ' All count queries of the first pass run here in one batch, and the first script
                ' is disposed right after.
                iResultSet = DBScript.Execute
            End Using

            ' The second script only collects the conflicting-ID queries and is executed only
            ' after the user agrees to save. Its command timeout and overall timeout are both
            ' raised because the union queries can be slow.
            Using DBScript As DBScript = CreateDBScript()

                DBScript.AddCommandTimeout(300000)
                DBScript.Timeout += 900000

                Application.StatusProgressPercent = 60
                Bobenum = ConfigurationInfo.BusinessObjectInfos.GetEnumerator
                Dim j As Integer
                Application.StatusProgressText = "Collecting errors..."
                ' Comparison pass: the progress bar moves from 60 to 70 percent.
                While Bobenum.MoveNext
                    Application.StatusProgressPercent = 60.0F + 10.0F * j / ConfigurationInfo.BusinessObjectInfos.Count
                    Dim Bo As BusinessObjectInfo = Bobenum.Current
                    If Bo Is Nothing Then Exit While

                    If Not Bo.Tables = "" Then

                        CounterID = Bo.ID & "."

                        Dim TableNames() As String = CType(TableList(Bo.ID), String())

                        Dim TableNumber As Integer
                        Dim JoinedCount As Long = CType(iResultSet.GetValue(CounterID & "join"), Long)
                        Dim CheckNumber As Integer
                        ' Each per-table count is compared with the joined count. For example,
                        ' joined=5, tbw2Items=5 and a second table=6 makes the check fail at index
                        ' 1.
                        For CheckNumber = 0 To TableNames.GetUpperBound(0)
                            If JoinedCount <> CType(iResultSet.GetValue(CounterID & CheckNumber), Long) Then
                                Application.StatusProgressText = "Conflicting " & Bo.CurrentCaption

                                Dim Text As String = ""
                                For TableNumber = 0 To TableNames.GetUpperBound(0)
                                    Text &= ", " & TableNames(TableNumber) & "=" & CType(iResultSet.GetValue(CounterID & TableNumber), Long)
                                Next

                                ' The summary line lists every table's count, such as "(joined=5,
                                ' tbw2Items=5, X=6)". The ID is added to BrokenBoidsList at the
                                ' same time, so both lists always hold the same number of entries.
                                UniqueNameTableList.Add("Inconsistent: " & Bo.CurrentCaption & ", ID=" & Bo.ID & ", GUID=" & Bo.GUID & " (joined=" & JoinedCount & Text & ")")
                                BrokenBoidsList.Add(Bo.ID)

                                ' cTables selects the Item_ID of every row that takes part in the
                                ' full join, using the stored FROM/JOIN clause.
                                Dim cTables As String = "SELECT Item_ID AS ID" & CStr(WhereTableList(Bo.ID))
                                Dim cUnion As String = ""
                                Dim cIDs As String = ""
                                Dim cIDIDs As String = ""

                                For TableNumber = 0 To TableNames.GetUpperBound(0)
                                    Dim TableInfo As DatabaseTableInfo = ConfigurationInfo.GetTableInfo(TableNames(TableNumber))
                                    If TableNumber > 0 Then
                                        cUnion &= " UNION "
                                        cIDs &= ","
                                        cIDIDs &= ","
                                    End If
                                    ' For each table, this selects IDs of this business object's
                                    ' rows that are missing from the full join.
                                    cUnion &= "(SELECT " & TableInfo.IDColumn & " AS ID FROM " & TableNames(TableNumber) & " WHERE " & _
                                        TableInfo.BOIDColumn & "=" & Bo.ID & " AND " & TableInfo.IDColumn & " NOT IN (" & cTables & " WHERE " & TableInfo.BOIDColumn & "=" & Bo.ID & "))"

                                    If TableNumber > 0 Then
                                        ' For each table after tbw2Items, this also selects IDs
                                        ' whose own BOID differs from the Item_BOID of the
                                        ' tbw2Items row with the same ID.
                                        cUnion &= " UNION (SELECT " & TableInfo.IDColumn & " AS ID FROM " & TableNames(TableNumber) & " INNER JOIN tbw2Items ON Item_ID=" & TableInfo.IDColumn & " WHERE " & TableInfo.BOIDColumn & "<>Item_BOID)"
                                    End If

                                    cIDs &= "'" & TableNames(TableNumber) & "'"
                                    cIDIDs &= "'" & TableInfo.IDColumn & "','" & TableInfo.BOIDColumn & "'"

                                    TableInfo = Nothing
                                Next

                                ' The union of both kinds of stray IDs is queued under
                                ' "<BOID>.items".
                                DBScript.AddSelectIgnoreException(CounterID & "items", cUnion)

                                ' Only the first mismatching table triggers a report, so each
                                ' business object is listed at most once.
                                Exit For
                            End If
                        Next CheckNumber

                    End If
                    j += 1
                End While

                If UniqueNameTableList.Count > 0 Then
                    If MsgBox("" & UniqueNameTableList.Count & " conflicting Business Objects found." & vbNewLine &
                                "Save details to file?", MsgBoxStyle.Question Or MsgBoxStyle.YesNo, "Inconsistent Business Objects") = MsgBoxResult.Yes Then
                        Dim FullIDsFile As String = Application.DataPath & "Conflicting_idlist.txt"
                        Application.StatusProgressText = "Requesting conflicting items..."
                        Application.StatusProgressPercent = 70
                        ' The queued ID queries run only here, after the user answers Yes, and the
                        ' progress bar jumps to 70 percent.
                        iResultSet = DBScript.Execute
                        Bobenum = ConfigurationInfo.BusinessObjectInfos.GetEnumerator
                        j = 0
                        ' FileMode.Create overwrites any earlier Conflicting_idlist.txt in
                        ' Application.DataPath.
                        Dim stream As New IO.FileStream(FullIDsFile, IO.FileMode.Create, IO.FileAccess.Write)
                        Dim writer As New IO.StreamWriter(stream, Text.Encoding.UTF8)
                        Dim i As Integer
                        For i = 0 To BrokenBoidsList.Count - 1
                            Application.StatusProgressPercent = 90.0F + 10.0F * i / BrokenBoidsList.Count

                            Dim lLower As Long = CLng(BrokenBoidsList.Item(i))

                            ' The result key is rebuilt from the stored business object ID,
                            ' matching the "<BOID>.items" name used when the query was queued.
                            ResultTable = iResultSet.GetTable(lLower & ".items")

                            If Not ResultTable Is Nothing Then

                                Dim RowNumber As Integer
                                For RowNumber = 0 To ResultTable.RowCount - 1
                                    ' Each stray ID is written on its own line, with the business
                                    ' objects in the order their conflicts were found.
                                    writer.WriteLine(CType(ResultTable.GetValue(RowNumber, 0), Long))
                                Next RowNumber

                            End If

                        Next i

                        writer.Close()
                        stream.Close()

                        FullIDsFile = Application.DataPath & "Conflicting_summary.txt"
                        stream = New IO.FileStream(FullIDsFile, IO.FileMode.Create, IO.FileAccess.Write)
                        writer = New IO.StreamWriter(stream, Text.Encoding.UTF8)

                        ' The loop bound comes from BrokenBoidsList, but UniqueNameTableList has
                        ' the same count because both lists are filled together.
                        For j = 0 To BrokenBoidsList.Count - 1
                            writer.WriteLine(CStr(UniqueNameTableList.Item(j)))
                        Next

                        writer.Close()
                        stream.Close()

                    End If

                End If

            End Using

        Catch ex As Exception
            ' Any failure is traced and shown to the user, and the Finally still hides the status
            ' bar.
            Trace.BW2Trace(ex, Me)

            MsgBox(ex.Message, MsgBoxStyle.OkOnly)

        Finally
            Application.StatusProgressVisible = False
        End Try
    End Sub

    ''' <summary>
    ''' Runs the same scan as FindConflicts but gives each conflicting business object to a
    ''' ConflictForm and shows all summary lines in it. No ID query is executed and no file is
    ''' written. If nothing conflicts, a plain message box says so.
    ''' </summary>
    Public Sub FindConflictsAndDelete()
        Application.StatusProgressVisible = True
        Try

            Dim Bobenum As IEnumerator = ConfigurationInfo.BusinessObjectInfos.GetEnumerator
            Dim UniqueNameTableList As New ArrayList
            Dim BrokenBoidsList As New ArrayList
            Dim CounterID As String
            Dim WhereTableList As New Hashtable
            Dim TableList As New Hashtable
            Dim iResultSet As ResultSet

            Using DBScript As DBScript = Application.CreateDBScript
                Dim i As Integer
                ' The configuration is refilled before the scan, after the enumerator has already
                ' been taken from BusinessObjectInfos.
                ConfigurationInfo.Fill()
                While Bobenum.MoveNext
                    Application.StatusProgressPercent = 30.0F * i / ConfigurationInfo.BusinessObjectInfos.Count
                    Dim Bo As BusinessObjectInfo = Bobenum.Current
                    If Bo Is Nothing Then Exit While

                    If Not Bo.Tables = "" Then

                        Application.StatusProgressText = "Scanning " & Bo.CurrentCaption
                        Dim TableNames() As String = Split(Bo.Tables, ";")

                        'Let tbw2items be key table, if necessary!
                        Dim TableNumber As Integer
                        For TableNumber = 0 To TableNames.GetUpperBound(0)
                            If TableNames(TableNumber) = "tbw2Items" Then Exit For
                        Next TableNumber

                        If TableNumber = TableNames.Length Then
                            ReDim Preserve TableNames(TableNames.Length)
                            TableNames(TableNames.GetUpperBound(0)) = TableNames(0)
                            TableNames(0) = "tbw2Items"
                        ElseIf TableNumber > 0 Then
                            TableNames(TableNumber) = TableNames(0)
                            TableNames(0) = "tbw2Items"
                        End If

                        CounterID = Bo.ID & "."

                        TableList.Add(Bo.ID, TableNames)

                        Dim FirstTable As String
                        Dim joinTableID As String
                        FirstTable = TableNames(0)
                        ' Unlike FindConflicts, the ID and BOID column names come from the table
                        ' info's IDColumn and BOIDColumn properties rather than from the prefix.
                        joinTableID = ConfigurationInfo.GetTableInfo(FirstTable).IDColumn
                        Dim JoinWheres As String = ConfigurationInfo.GetTableInfo(FirstTable).BOIDColumn & "=" & Bo.ID
                        Dim JoinSQL As String = " FROM " & FirstTable

                        DBScript.AddSelectIgnoreException(CounterID & "0", "SELECT COUNT(*) FROM " & FirstTable & " WHERE " & JoinWheres)

                        For TableNumber = 1 To TableNames.GetUpperBound(0)
                            Dim newjoinTableID As String = ConfigurationInfo.GetTableInfo(TableNames(TableNumber)).IDColumn
                            Dim WhereBOID As String = ConfigurationInfo.GetTableInfo(TableNames(TableNumber)).BOIDColumn & "=" & Bo.ID
                            JoinSQL &= " INNER JOIN " & TableNames(TableNumber) & " ON " & joinTableID & "=" & newjoinTableID
                            DBScript.AddSelectIgnoreException(CounterID & TableNumber, "SELECT COUNT(*) FROM " & TableNames(TableNumber) & " WHERE " & WhereBOID)

                            joinTableID = newjoinTableID
                            FirstTable = TableNames(TableNumber)
                        Next

                        WhereTableList.Add(Bo.ID, JoinSQL)

                        JoinSQL = "SELECT COUNT(*)" & JoinSQL & " WHERE " & JoinWheres
                        DBScript.AddSelectIgnoreException(CounterID & "join", JoinSQL)

                    End If

                    i += 1
                    Application.DoEvents(False)
                End While

                Application.StatusProgressText = "Requesting Database..."
                ' This is the only database round trip of the method, and the script is disposed
                ' before the comparison starts.
                iResultSet = DBScript.Execute
            End Using

            Application.StatusProgressPercent = 60
            Bobenum = ConfigurationInfo.BusinessObjectInfos.GetEnumerator
            Dim j As Integer
            Application.StatusProgressText = "Collecting errors..."
            ' The form is created before the comparison loop and receives every conflicting
            ' business object through Add.
            Dim fConflict As New ConflictForm(Me)
            While Bobenum.MoveNext
                Application.StatusProgressPercent = 60.0F + 10.0F * j / ConfigurationInfo.BusinessObjectInfos.Count
                Dim Bo As BusinessObjectInfo = Bobenum.Current
                If Bo Is Nothing Then Exit While

                If Not Bo.Tables = "" Then

                    CounterID = Bo.ID & "."

                    Dim TableNames() As String = CType(TableList(Bo.ID), String())

                    Dim TableNumber As Integer
                    Dim JoinedCount As Long = CType(iResultSet.GetValue(CounterID & "join"), Long)
                    Dim CheckNumber As Integer
                    For CheckNumber = 0 To TableNames.GetUpperBound(0)
                        If JoinedCount <> CType(iResultSet.GetValue(CounterID & CheckNumber), Long) Then
                            Application.StatusProgressText = "Conflicting " & Bo.CurrentCaption

                            ' A business object is added once, at its first mismatching table,
                            ' because the loop exits right after.
                            fConflict.Add(Bo)

                            Dim Text As String = ""
                            For TableNumber = 0 To TableNames.GetUpperBound(0)
                                Text &= ", " & TableNames(TableNumber) & "=" & CType(iResultSet.GetValue(CounterID & TableNumber), Long)
                            Next

                            UniqueNameTableList.Add("Inconsistent: " & Bo.CurrentCaption & ", ID=" & Bo.ID & ", GUID=" & Bo.GUID & " (joined=" & JoinedCount & Text & ")")
                            BrokenBoidsList.Add(Bo.ID)

                            Dim cTables As String = "SELECT Item_ID AS ID" & CStr(WhereTableList(Bo.ID))
                            Dim cUnion As String = ""
                            Dim cIDs As String = ""
                            Dim cIDIDs As String = ""

                            For TableNumber = 0 To TableNames.GetUpperBound(0)
                                Dim TableInfo As DatabaseTableInfo = ConfigurationInfo.GetTableInfo(TableNames(TableNumber))
                                If TableNumber > 0 Then
                                    cUnion &= " UNION "
                                    cIDs &= ","
                                    cIDIDs &= ","
                                End If
                                cUnion &= "(SELECT " & TableInfo.IDColumn & " AS ID FROM " & TableNames(TableNumber) & " WHERE " & _
                                    TableInfo.BOIDColumn & "=" & Bo.ID & " AND " & TableInfo.IDColumn & " NOT IN (" & cTables & " WHERE " & TableInfo.BOIDColumn & "=" & Bo.ID & "))"

                                If TableNumber > 0 Then
                                    cUnion &= " UNION (SELECT " & TableInfo.IDColumn & " AS ID FROM " & TableNames(TableNumber) & " INNER JOIN tbw2Items ON Item_ID=" & TableInfo.IDColumn & " WHERE " & TableInfo.BOIDColumn & "<>Item_BOID)"
                                End If

                                cIDs &= "'" & TableNames(TableNumber) & "'"
                                cIDIDs &= "'" & TableInfo.IDColumn & "','" & TableInfo.BOIDColumn & "'"

                                TableInfo = Nothing
                            Next

                            Exit For
                        End If
                    Next CheckNumber

                End If
                j += 1
            End While

            If UniqueNameTableList.Count > 0 Then
                ' The form's details text holds one summary line per conflicting business object.
                fConflict.Details = Join(UniqueNameTableList.ToArray, vbNewLine)
                fConflict.ShowDialog()
            Else
                MsgBox("No conflicts found...", MsgBoxStyle.Information)
            End If
            ' The form is disposed whether it was shown or not, but an exception thrown earlier
            ' skips this line.
            fConflict.Dispose()

        Catch ex As Exception
            Trace.BW2Trace(ex, Me)

            MsgBox(ex.Message, MsgBoxStyle.OkOnly)

        Finally
            Application.StatusProgressVisible = False
        End Try

    End Sub

#End Region


#Region "Regenerate phone numbers"

    ''' <summary>
    ''' Rebuilds the phone-number and email lookup tables from the current property values. The
    ''' first Execute reads the values and the second one, run after confirmation or when silent is
    ''' True, replaces both tables in one transaction. The hourglass and progress text are used only
    ''' when not silent and a provider is given.
    ''' </summary>
    Public Sub RegenerateContentTypeProperties(prog As IProgressBarProvider, silent As Boolean)
        ' A missing provider only suppresses progress output. When silent is False the
        ' confirmation box is still shown.
        If Not silent AndAlso Not prog Is Nothing Then
            Application.Hourglass()

            prog.ProgressBarText = "Scanning Database..."
            prog.ProgressBarPercent = 20

        End If
        Try

            Dim iResultSet As ResultSet

            Using DBScript As DBScript = Application.CreateDBScript
                DBScript.AddCommandTimeout(300000)
                DBScript.Timeout = 300000

                Dim RunNumber As Integer = 0

                Dim listPropertyInfo As New ArrayList
                Dim listPropertyContentType As New ArrayList

                Dim Bobenum As IEnumerator = ConfigurationInfo.BusinessObjectInfos.GetEnumerator
                While Bobenum.MoveNext
                    Dim Bo As BusinessObjectInfo = Bobenum.Current
                    If Bo Is Nothing Then Exit While

                    Dim pi As Integer
                    For pi = 0 To Bo.PropertyInfos.Count - 1
                        Dim PropertyInfo As PropertyInfo = Bo.PropertyInfos.Item(pi)

                        ' ctNormal, ctFaxNumber and ctCellPhone values are all converted as phone
                        ' numbers in the rebuild below. Only ctEmailAddress values go to the email
                        ' table.
                        Select Case PropertyInfo.m_ContentType
                            Case OblaTec.BW2Browser.Infos.PropertyInfo.ContentType.ctPhoneNumber, OblaTec.BW2Browser.Infos.PropertyInfo.ContentType.ctFaxNumber, OblaTec.BW2Browser.Infos.PropertyInfo.ContentType.ctCellPhone, OblaTec.BW2Browser.Infos.PropertyInfo.ContentType.ctNormal, OblaTec.BW2Browser.Infos.PropertyInfo.ContentType.ctEmailAddress

                                Dim ItemTable As DatabaseTableInfo = ConfigurationInfo.GetTableInfo(PropertyInfo.m_Table)
                                RunNumber += 1
                                ' Each matching property gets its own query, numbered from 1, that
                                ' returns the item ID and the non-empty property value for this
                                ' business object.
                                DBScript.AddSelect(RunNumber, "SELECT " & ItemTable.IDColumn & ", " & PropertyInfo.m_Name & " FROM " & PropertyInfo.m_Table & " WHERE " & ItemTable.BOIDColumn & "=" & Bo.ID & " AND " & PropertyInfo.m_Name & "<>''")

                                ' These two lists run parallel to the query numbers, with query n
                                ' at list index n-1.
                                listPropertyInfo.Add(PropertyInfo.m_Table & "." & PropertyInfo.m_Name)
                                listPropertyContentType.Add(PropertyInfo.m_ContentType)

                                ItemTable = Nothing
                        End Select

                    Next pi

                End While

                ' When no property qualifies, nothing is executed and both lookup tables are left
                ' untouched.
                If RunNumber > 0 Then
                    iResultSet = DBScript.Execute
                    Dim RowCount As Integer = 0
                    Dim i As Integer
                    ' The total row count is shown in the confirmation box.
                    For i = 1 To RunNumber
                        RowCount += iResultSet.GetRowCount(i)
                    Next

                    If silent OrElse (MsgBox("Regenerate all " & RowCount & " phone numbers/emails?", MsgBoxStyle.OkCancel Or MsgBoxStyle.Question) = MsgBoxResult.Ok) Then

                        DBScript.AddCommandTimeout(300000)
                        DBScript.Timeout = 300000
                        ' The transaction is committed when the script executes, so the deletes
                        ' and inserts take effect together.
                        DBScript.AddBeginTransaction()
                        DBScript.AddCommitAllTransactionsOnExecute()

                        ' Both lookup tables are emptied completely, so rows for properties that
                        ' no longer qualify disappear too.
                        DBScript.AddSQL("DELETE FROM tbw2PhoneNumbers")
                        DBScript.AddSQL("DELETE FROM tbw2EmailAddresses")

                        Dim DoubleCheck As IDictionary = CollectionsUtil.CreateCaseInsensitiveHashtable()
                        For i = 1 To RunNumber
                            Dim CurrentTable As Table = iResultSet.GetTable(i)
                            Dim PropertyType As Byte
                            Dim j As Integer
                            ' Query i belongs to list entry i-1, which holds that property's
                            ' content type.
                            PropertyType = CType(listPropertyContentType.Item(i - 1), Byte)
                            If PropertyType = OblaTec.BW2Browser.Infos.PropertyInfo.ContentType.ctEmailAddress Then
                                For j = 0 To CurrentTable.RowCount - 1
                                    Dim Searchstring As String = CType(CurrentTable.GetValue(j, 1), String)
                                    If Not Searchstring = "" Then
                                        Dim ItemID As String = CType(CurrentTable.GetValue(j, 0), String)
                                        Dim KeyID As String = "email." & Searchstring & "." & ItemID
                                        If Not DoubleCheck.Contains(KeyID) Then
                                            Dim idxDom As Integer = Searchstring.IndexOf("@")
                                            Dim Domain As String = ""
                                            If idxDom >= 0 Then Domain = Searchstring.Substring(idxDom + 1)
                                            DoubleCheck.Add(KeyID, 1)
                                            ' The address and domain are passed as parameters @1
                                            ' and @2, both lowercased with the invariant culture.
                                            ' The item ID is placed into the SQL text directly.
                                            DBScript.AddSQL("INSERT INTO tbw2EmailAddresses (EmailAddress_Address, EmailAddress_Item_ID, EmailAddress_Domain) VALUES (@1," & ItemID & ",@2)", Searchstring.ToLower(Globalization.CultureInfo.InvariantCulture), Domain.ToLower(Globalization.CultureInfo.InvariantCulture))
                                        End If
                                    End If
                                Next

                            Else
                                For j = 0 To CurrentTable.RowCount - 1
                                    ' Phone-like values are normalised by
                                    ' TextConverter.PhoneNumberToSearchableString, and values that
                                    ' convert to an empty string are skipped.
                                    Dim Searchstring As String = TextConverter.PhoneNumberToSearchableString(CType(CurrentTable.GetValue(j, 1), String))
                                    If Not Searchstring = "" Then
                                        Dim ItemID As String = CType(CurrentTable.GetValue(j, 0), String)
                                        Dim KeyID As String = "phone." & Searchstring & "." & ItemID
                                        If Not DoubleCheck.Contains(KeyID) Then
                                            DoubleCheck.Add(KeyID, 1)
                                            DBScript.AddSQL("INSERT INTO tbw2PhoneNumbers (PhoneNumber_SearchString, PhoneNumber_Item_ID) VALUES (@1," & ItemID & ")", Searchstring)
                                        End If
                                    End If
                                Next
                            End If
                        Next

                        ' This second Execute runs the deletes and all queued inserts.
                        DBScript.Execute()
                    End If
                End If
            End Using

        Finally
            ' Mirrors the start of the method, so the hourglass is ended only when it was started.
            If Not silent AndAlso Not prog Is Nothing Then
                Application.EndHourglass()
            End If
        End Try
    End Sub


#End Region

End Class
