' Manages a business solution item: its menus, grid toolbars, the enabling of grid commands, and
' bulk operations over every item tied to the solution's GUID. Copying and exporting share
' LoopTables, which queries twelve item groups, adds up their rows for progress and passes each
' group to CopyTable or ExportTable in a fixed order. OnImport reads the same twelve groups back
' through ImportTable in that order, so the two sequences must stay aligned. Import first deletes
' the solution's translations, records the existing IDs with GetOldIDs and strikes off each one
' that is re-imported. DeleteSolution queues all its deletions in one DBScript transaction through
' DeleteBusinessItems and DeleteObject, and CreateBusinessObjects turns wizard selections into
' stream items with hidden translations.
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Forms
Imports OblaTec.BW2Browser.Tools
Imports OblaTec.BW2Browser.Infos
Imports OblaTec.BW2Browser.Controls
Imports OblaTec.BW2Browser.Translation
Imports OblaTec.BW2Browser.Database
Imports OblaTec.BW2Global

Namespace SystemSolution
''' <summary>
''' For users who are not solution developers, OnCreate sets ReadOnly. That flag then drives menu
''' enabling, action hiding in OnQueryActionRestriction and the grid command checks in
''' OnControlEvent.
''' </summary>
Public NotInheritable Class Solution
    Inherits BusinessItem

    ''' <summary>
    ''' Nested item whose OnCreate registers three string properties: Current, Info and State.
    ''' </summary>
    Private Class BusinessSolutionExportInformation
        Inherits OblaTec.BW2Browser.BusinessObjects.BusinessItem
        Private m_IsImport As Boolean
        Public Sub New()
            MyBase.New()
        End Sub
        Protected Overrides Sub OnCreate()
            Properties.Add("Current", BusinessProperty.BusinessPropertyDataTypeEnum.tString, True)
            Properties.Add("Info", BusinessProperty.BusinessPropertyDataTypeEnum.tString, True)
            Properties.Add("State", BusinessProperty.BusinessPropertyDataTypeEnum.tString, True)
        End Sub
    End Class

    Private m_InfoItem As BusinessSolutionExportInformation

    ''' <summary>
    ''' Context menu for the rows of TreeGridBusinessObjects. OnCreate fills it only for solution
    ''' developers and OnLayout attaches it, so for other users it stays empty.
    ''' </summary>
    Private m_MenuBusinessObjects As OblaTec.BW2Browser.Tools.MenuBar

    Private m_SolutionDeveloperTable As OblaTec.BW2Browser.Tools.Table = New OblaTec.BW2Browser.Tools.Table

    ''' <summary>
    ''' Assigned in OnLayout and cleared in OnClose. While it is set, its CacheChanged event reaches
    ''' m_app_CacheChanged.
    ''' </summary>
    Private WithEvents m_app As Application

    ''' <summary>
    ''' Toolbar cell indexes returned by AddCell in OnLayout. The import button goes into
    ''' m_privateCellTGBO, and the two Excel translation buttons go into
    ''' m_privateCellTGTranslations.
    ''' </summary>
    Private m_privateCellTGBO As Integer
    Private m_privateCellTGImages As Integer
    Private m_privateCellTGTranslations As Integer

    ''' <summary>
    ''' Reset to False before the wizard opens from the grid's NewItem event, and set to True by
    ''' WizardControlEventHandler when the exit button is clicked. OnControlEvent reads it
    ''' afterwards to decide whether the event counts as handled.
    ''' </summary>
    Private m_WizardCancelled As Boolean

    Private m_TableOverridden As Table

    ''' <summary>
    ''' Inserted unchanged into the IN (...) clause of ExportTranslationsViaExcel, which limits the
    ''' exported translations to the BOIDs this expression produces.
    ''' </summary>
    Private m_AllowedTranslationBOIDsExpression As String = "[{GetBusinessObjectMemberIDs(f05633a7-1ddb-4a8c-ac23-d6045bcf9f83)}]"

    ''' <summary>
    ''' Builds the Type captions and registers all menus. OnLayout later looks up ObjectImport and
    ''' the two Excel menus by key and attaches m_MenuBusinessObjects, so every key used there must
    ''' be added here.
    ''' </summary>
    Protected Overrides Sub OnCreate()
        Dim TypeItems As ListItems = New ListItems(True)
        ' The Type property stores the Long values 0, 1 and 2; these entries supply the caption
        ' shown for each value.
        TypeItems.Add(CType(0, Long), "Internal")
        TypeItems.Add(CType(1, Long), "External")
        TypeItems.Add(CType(2, Long), "PlatformService")
        Properties("Type").ListItems = TypeItems

        m_MenuBusinessObjects = New OblaTec.BW2Browser.Tools.MenuBar

        Menus.Add("CreateItem", "CreateItem", "new", "TTTCreateItem")
        ' ReadOnly must be set here, before the Enabled assignments below, because those
        ' assignments read it.
        If Portal.User.IsSolutionDeveloper = True Then
            m_MenuBusinessObjects.Add(Menus.Add("EditLayoutBusinessObject", "EditLayout", "editlayout", ""))
            m_MenuBusinessObjects.Add(Menus.Add("EditBrowseLayoutBusinessObject", "EditBrowseLayout", "editlayout_browse", ""))
            ' The CreateItem menu registered above is reused as an entry of the row context menu.
            m_MenuBusinessObjects.Add(Menus.Item("CreateItem"))
        Else
            Me.ReadOnly = True
        End If

        'the object context menu
        Menus.Add("ObjectImport", "ImportItem", "import", "TTTImportItem")

        Menus.Add("NewBusinessObject", "OpenBusinessObjectWizard", "New", "TTTOpenBusinessObjectWizard").Enabled = Not [ReadOnly]

        'the translation context menu
        Menus.Add("ExportTranslationsViaExcel", "ExportTranslations", "excelexport2", "ExportTranslationsTooltip").Enabled = Not [ReadOnly]
        Menus.Add("ImportTranslationsViaExcel", "ImportTranslations", "excelimport", "ImportTranslationsTooltip").Enabled = Not [ReadOnly]

    End Sub

    ''' <summary>
    ''' Setting the WithEvents field to Nothing detaches m_app_CacheChanged, so cache notifications
    ''' stop once the solution closes.
    ''' </summary>
    Protected Overrides Sub OnClose(ByRef cancel As Boolean)
        m_app = Nothing
    End Sub

    ''' <summary>
    ''' Reacts only to cache updates for items of one fixed type. On a change that is not a delete,
    ''' it looks up the linked registry entry ID through the cache and asks TGRegistry to redraw
    ''' that row.
    ''' </summary>
    Private Sub m_app_CacheChanged(ByVal ItemID As Long, ByVal boi As Infos.BusinessObjectInfo, ByVal delete As Boolean) Handles m_app.CacheChanged
        ' Any error is skipped, such as a missing TGRegistry host control or a non-numeric ID
        ' text, so the handler always returns normally.
        On Error Resume Next

        If boi.GUID = "e4d0ec4a-a166-4b54-94c8-e66de76da9cf" Then 'Registry entry changed

            If Not delete Then
                Dim reID As String = Me.Portal.Cache.GetItemText(ItemID, "[{UserRegistryEntry_RegistryEntry_ID}]")
                ' An empty text means there is no linked registry entry, so no row is invalidated.
                If reID <> "" Then
                    CType(Me.Host("TGRegistry"), Controls.TreeGrid).InvalidateRow(CType(reID, Long))
                End If
            End If

        End If

    End Sub

    Protected Overrides Sub OnExport(ByVal bw As System.IO.BinaryWriter)
    End Sub

    ''' <summary>
    ''' Writes one table of items in a length-prefixed layout: the row count, then for each row an
    ''' Int32 byte length followed by that many bytes of the item's own export. ImportTable reads
    ''' exactly this layout, so the two must change together. CurrentCount is passed by reference
    ''' across all tables of one run, so the progress bar advances over the whole export.
    ''' </summary>
    Private Sub ExportTable(ByVal tb As Tools.Table, ByVal bw As System.IO.BinaryWriter, ByVal IDColumn As String, ByRef CurrentCount As Integer, ByVal TotalCount As Integer)
        Dim i As Integer
        Dim b() As Byte

        ' The count is written before any row is tried, because ImportTable loops exactly that
        ' many times whether or not the rows succeed.
        bw.Write(tb.RowCount)
        For i = 0 To tb.RowCount - 1

            Dim bi As BusinessObjects.BusinessItem = Nothing

            Try
                bi = OpenItem(CType(tb.GetValue(i, IDColumn), Long))
            Catch ex As Exception
                ' A row whose item cannot be opened is written as length 0. ImportTable skips such
                ' entries but still counts them, which keeps the reader and writer in step.
                bw.Write(0)
                Try
                    bi.Close()
                Catch

                End Try
            End Try

            If bi IsNot Nothing Then

                ' Each item is exported into its own memory stream first, because its byte length
                ' must be written before its bytes.
                Dim ms As System.IO.MemoryStream = New System.IO.MemoryStream
                Dim bw2 As System.IO.BinaryWriter = New System.IO.BinaryWriter(ms)

                bi.Export(bw2)
                b = ms.ToArray
                bw2.Close()
                ms.Close()

                ' For example, an item that exports 120 bytes becomes the Int32 120 followed by
                ' those 120 bytes; an item that exports nothing writes only the length 0.
                bw.Write(b.Length)
                If b.Length > 0 Then
                    bw.Write(b)
                End If

                bi.Close()

            End If

            CurrentCount += 1
            ' Progress is cumulative over all tables. With a TotalCount of 40, finishing the tenth
            ' item overall gives 10 / 40 * 100 = 25 percent. TotalCount is the sum of every
            ' table's rows from LoopTables, so it is nonzero whenever this loop body runs.
            Me.Application.StatusProgressPercent = CurrentCount / TotalCount * 100

        Next

    End Sub

    ''' <summary>
    ''' Collects the IDs of the items currently tied to this solution in the stream and table groups
    ''' queried below. Each ID is stored as both key and value. Stream-based groups are fetched
    ''' unfiltered and narrowed in memory; the other groups are filtered by solution GUID in the SQL
    ''' itself.
    ''' </summary>
    Private Function GetOldIDs() As Hashtable
        Dim HT As Hashtable = New Hashtable
        Dim S As String

        S = "SELECT Stream_Stream0, Stream_ID "
        S = S & "FROM tbw2Items INNER JOIN "
        S = S & "tbw2Streams ON tbw2Items.Item_ID = tbw2Streams.Stream_BOID "
        S = S & "WHERE (tbw2Items.Item_Guid = '957f6f11-c47e-4237-aab4-8cf31318fd22')"
        Dim tb As Tools.Table = GetTable(S)
        ' The BusinessSolutionGUID column only exists after ExtractStreamColumns unpacks the
        ' stream, so for stream groups the solution filter runs on the table in memory rather than
        ' in the SQL.
        tb = tb.ExtractStreamColumns()

        tb.Filters.Add(tb.Columns.Column("BusinessSolutionGUID").Index, FilterOperator.equal, Me.GUID, False)
        tb.Filters.Filter()
        AddTableToHT(HT, tb, "Stream_ID")

        ' Table-based groups carry the solution GUID in a column of their own, so the filter goes
        ' straight into the WHERE clause.
        S = "SELECT tbw2PortalStorageGroups.PortalStorageGroup_ID "
        S = S & "FROM tbw2Items INNER JOIN "
        S = S & "tbw2PortalStorageGroups ON tbw2Items.Item_ID = tbw2PortalStorageGroups.PortalStorageGroup_BOID "
        S = S & "WHERE (tbw2Items.Item_Guid = 'c88b82d7-97da-4be1-95d3-268950cc8be3') AND (tbw2PortalStorageGroups.PortalStorageGroup_BusinessSolution_Guid = '" & Me.GUID & "')"
        tb = GetTable(S)
        AddTableToHT(HT, tb, "PortalStorageGroup_ID")

        S = "SELECT Stream_Stream0, Stream_ID "
        S = S & "FROM tbw2Items INNER JOIN "
        S = S & "tbw2Streams ON tbw2Items.Item_ID = tbw2Streams.Stream_BOID "
        S = S & "WHERE (tbw2Items.Item_Guid = '6757bd16-bb73-4418-96b9-0371e087edee')"

        tb = GetTable(S)
        tb = tb.ExtractStreamColumns()

        tb.Filters.Add(tb.Columns.Column("BusinessSolutionGUID").Index, FilterOperator.equal, Me.GUID, False)
        tb.Filters.Filter()
        AddTableToHT(HT, tb, "Stream_ID")

        S = "SELECT Stream_Stream0, Stream_ID "
        S = S & "FROM tbw2Items INNER JOIN "
        S = S & "tbw2Streams ON tbw2Items.Item_ID = tbw2Streams.Stream_BOID "
        S = S & "WHERE (tbw2Items.Item_Guid = '3231470f-6b50-41a5-827b-26280d49c25d')"

        tb = GetTable(S)
        tb = tb.ExtractStreamColumns()

        tb.Filters.Add(tb.Columns.Column("BusinessSolutionGUID").Index, FilterOperator.equal, Me.GUID, False)
        tb.Filters.Filter()
        AddTableToHT(HT, tb, "Stream_ID")

        S = "SELECT Stream_Stream0, Stream_ID "
        S = S & "FROM tbw2Items INNER JOIN "
        S = S & "tbw2Streams ON tbw2Items.Item_ID = tbw2Streams.Stream_BOID "
        S = S & "WHERE (tbw2Items.Item_Guid = 'a7c63bd7-ce6a-40c9-825c-220ea34903b1')"

        tb = GetTable(S)
        tb = tb.ExtractStreamColumns()

        tb.Filters.Add(tb.Columns.Column("BusinessSolutionGUID").Index, FilterOperator.equal, Me.GUID, False)
        tb.Filters.Filter()
        AddTableToHT(HT, tb, "Stream_ID")

        S = "SELECT tbw2Translations.Translation_ID "
        S = S & "FROM tbw2Items INNER JOIN "
        S = S & "tbw2Translations ON tbw2Items.Item_ID = tbw2Translations.Translation_BOID "
        S = S & "WHERE (tbw2Items.Item_Guid = '36c4a51a-a5ca-42df-beea-e36eb787b30e') AND (tbw2Translations.Translation_BusinessSolution_Guid = '" & Me.GUID & "')"
        tb = GetTable(S)
        AddTableToHT(HT, tb, "Translation_ID")

        S = "SELECT tbw2Images.Image_ID "
        S = S & "FROM tbw2Items INNER JOIN "
        S = S & "tbw2Images ON tbw2Items.Item_ID = tbw2Images.Image_BOID "
        S = S & "WHERE (tbw2Items.Item_Guid = '667ccc9e-fa23-4c67-9a15-207d7dd111ed') AND (tbw2Images.Image_BusinessSolution_Guid = '" & Me.GUID & "')"
        tb = GetTable(S)
        AddTableToHT(HT, tb, "Image_ID")

        S = "SELECT tbw2Roles.Role_ID "
        S = S & "FROM tbw2Items INNER JOIN "
        S = S & "tbw2Roles ON tbw2Items.Item_ID = tbw2Roles.Role_BOID "
        S = S & "WHERE (tbw2Items.Item_Guid = '1c642167-1e80-4a0f-8524-7ddbf81bb0df') AND (tbw2Roles.Role_BusinessSolution_Guid = '" & Me.GUID & "')"
        tb = GetTable(S)
        AddTableToHT(HT, tb, "Role_ID")

        S = "SELECT tbw2SecurityGroups.SecurityGroup_ID "
        S = S & "FROM tbw2Items INNER JOIN "
        S = S & "tbw2SecurityGroups ON tbw2Items.Item_ID = tbw2SecurityGroups.SecurityGroup_BOID "
        S = S & "WHERE (tbw2Items.Item_Guid = 'd171645c-c9f0-48e1-85b1-6f0153a7f492') AND (tbw2SecurityGroups.SecurityGroup_BusinessSolution_Guid = '" & Me.GUID & "')"
        tb = GetTable(S)
        AddTableToHT(HT, tb, "SecurityGroup_ID")

        S = "SELECT tbw2SecurityGroupsMembers.SecurityGroupMember_ID "
        S = S & "FROM tbw2Items INNER JOIN "
        S = S & "tbw2SecurityGroupsMembers ON tbw2Items.Item_ID = tbw2SecurityGroupsMembers.SecurityGroupMember_BOID "
        S = S & "WHERE (tbw2Items.Item_Guid = 'cb513145-51ce-4838-b310-e96816679a96') AND (tbw2SecurityGroupsMembers.SecurityGroupMember_BusinessSolution_Guid = '" & Me.GUID & "')"
        tb = GetTable(S)
        AddTableToHT(HT, tb, "SecurityGroupMember_ID")

        S = "SELECT tbw2RolesSecuritySettings.RoleSecurity_ID "
        S = S & "FROM tbw2Items INNER JOIN "
        S = S & "tbw2RolesSecuritySettings ON tbw2Items.Item_ID = tbw2RolesSecuritySettings.RoleSecurity_BOID "
        S = S & "WHERE (tbw2Items.Item_Guid = '5f78a63b-a24e-45a2-9835-aeada917f64e') AND (tbw2RolesSecuritySettings.RoleSecurity_BusinessSolution_Guid = '" & Me.GUID & "')"
        tb = GetTable(S)
        AddTableToHT(HT, tb, "RoleSecurity_ID")

        ' OnImport removes each re-imported ID from this table and then opens and closes whatever
        ' is left.
        Return HT
    End Function

    ''' <summary>
    ''' Hashtable.Add throws when a key is already present, so an ID returned by two of the queries
    ''' in GetOldIDs aborts the whole collection.
    ''' </summary>
    Private Sub AddTableToHT(ByVal HT As Hashtable, ByVal tb As Tools.Table, ByVal IDFieldName As String)
        Dim i As Integer

        For i = 0 To tb.RowCount - 1
            HT.Add(CType(tb.GetValue(i, IDFieldName), Long), CType(tb.GetValue(i, IDFieldName), Long))
            ' Yields to the message loop after each row so the UI keeps responding while large
            ' solutions load.
            Application.DoEvents()
        Next

    End Sub

    ''' <summary>
    ''' Replaces this solution's dependent items with those in the stream. It deletes the existing
    ''' translations, reads the item total and snapshots the remaining IDs with GetOldIDs. It then
    ''' imports twelve groups in the order LoopTables writes them, and finally opens and closes each
    ''' earlier item that was not re-imported.
    ''' </summary>
    Protected Overrides Sub OnImport(ByVal br As System.IO.BinaryReader)
        Dim UserTraceException As Exception
        Dim bi As OblaTec.BW2Browser.BusinessObjects.BusinessItem

        Dim i As Integer
        Dim b() As Byte
        Dim Done As Integer
        Dim NrOfItems As Integer
        Dim OrgItemSize As Integer

        ' A leading byte of 0 means the stream carries no solution content, and in that case
        ' nothing is deleted or imported.
        If br.ReadByte() = 0 Then Exit Sub

        Try
            Application.Hourglass()
            Application.StatusProgressVisible = True
            Application.StatusProgressText = "starting Import"

            Dim DBS As DBScript = New DBScript(Me, True)
            ' Both deletes are queued in one script and executed before any entry is read from the
            ' stream, so this solution's translations are gone before their replacements arrive.
            DBS.AddBeginTransaction()

            Dim SQLString As String
            SQLString = "SELECT Translation_ID FROM tbw2Translations WHERE Translation_BusinessSolution_Guid = '" & Me.GUID & "'"


            'delete all items and translations based on this solution
            DBS.AddSQL("DELETE FROM tbw2Items WHERE Item_ID IN ( " & SQLString & " )")

            DBS.AddSQL("DELETE FROM tbw2Translations WHERE tbw2Translations.Translation_BusinessSolution_Guid = '" & Me.GUID & "'")
            DBS.AddCommitAllTransactionsOnExecute()
            DBS.Execute()

            ' The item total from the stream is used only as the denominator for progress
            ' percentages.
            NrOfItems = br.ReadInt32
            Done = 0

            'load in the old ids so cleanup afterwards will go OK
            Dim HTIDs As Hashtable = GetOldIDs()

            Application.StatusProgressText = "importing BusinessObject"
            ' The twelve ImportTable calls must keep the same order and number as the CopyTable
            ' and ExportTable calls in LoopTables, because each call consumes exactly one table
            ' block from the stream.
            ImportTable(br, "BusinessSolutionGUID", HTIDs, Done, NrOfItems)

            Application.StatusProgressText = "importing Translations"
            ImportTable(br, "Translation_BusinessSolution_Guid", HTIDs, Done, NrOfItems)

            Application.StatusProgressText = "importing BusinessObjectGroups"
            ImportTable(br, "BusinessSolutionGUID", HTIDs, Done, NrOfItems)

            Application.StatusProgressText = "importing StorageGroups"
            ImportTable(br, "PortalStorageGroup_BusinessSolution_Guid", HTIDs, Done, NrOfItems)

            Application.StatusProgressText = "importing BusinessObjects"
            ImportTable(br, "BusinessSolutionGUID", HTIDs, Done, NrOfItems)

            Application.StatusProgressText = "importing Patterns"
            ImportTable(br, "BusinessSolutionGUID", HTIDs, Done, NrOfItems)

            Application.StatusProgressText = "importing Assemblies"
            ImportTable(br, "BusinessSolutionGUID", HTIDs, Done, NrOfItems)

            Application.StatusProgressText = "importing Images"
            ImportTable(br, "Image_BusinessSolution_Guid", HTIDs, Done, NrOfItems)

            Application.StatusProgressText = "importing Roles"
            ImportTable(br, "Role_BusinessSolution_Guid", HTIDs, Done, NrOfItems)

            Application.StatusProgressText = "importing SecurityGroups"
            ImportTable(br, "SecurityGroup_BusinessSolution_Guid", HTIDs, Done, NrOfItems)

            Application.StatusProgressText = "importing SecurityGroupMembers"
            ImportTable(br, "SecurityGroupMember_BusinessSolution_Guid", HTIDs, Done, NrOfItems)

            Application.StatusProgressText = "importing RoleSecuritySettings"
            ImportTable(br, "RoleSecurity_BusinessSolution_Guid", HTIDs, Done, NrOfItems)

            Application.StatusProgressText = "cleaning up..."

            Dim en As DictionaryEntry
            Dim ItemID As Long
            OrgItemSize = 1
            ' Each ID still in HTIDs existed before the import but was not re-imported, and each
            ' one is opened and closed again here.
            Dim de As System.Collections.IDictionaryEnumerator = HTIDs.GetEnumerator()
            While de.MoveNext()
                en = CType(de.Current, DictionaryEntry)
                ItemID = CLng(en.Value)
                Try
                    bi = OpenItem(ItemID)
                Catch ex As Exception
                    Try
                        bi.Close()
                    Catch
                    End Try
                End Try

                If bi IsNot Nothing Then
                    bi.Close()
                End If
                OrgItemSize += 1
            End While

        Catch ex As Exception
            ' Any failure is traced for the user and not rethrown, so the import ends without
            ' raising an error to its caller.
            UserTraceException = ex : Me.Portal.Trace.UserTrace(UserTraceException, Me)
        Finally
            ' Runs on success and on failure alike, so the progress bar and the hourglass are
            ' always reset.
            Application.StatusProgressVisible = False
            Application.EndHourglass()
        End Try

        GetTable("SELECT * FROM tbw2Items WHERE 0=1")

    End Sub

    ''' <summary>
    ''' Reads one table block written by ExportTable: an Int32 entry count, then for each entry an
    ''' Int32 length and that many bytes. Each non-empty entry is imported into this solution
    ''' through Portal.Import. The imported item's ID is then removed from HTIDs so the cleanup pass
    ''' in OnImport leaves it alone.
    ''' </summary>
    Private Sub ImportTable(ByVal br As System.IO.BinaryReader, ByVal SolPropName As String, ByVal HTIDs As Hashtable, ByRef CurrentCount As Integer, ByVal TotalCount As Integer)
        Dim i As Integer
        Dim TableNo As Integer
        Dim EntriesInThisTable As Integer
        Dim TableSize As Integer
        Dim b() As Byte
        Dim JustImportedOldID As Long

        ' TableNo is the RowCount that ExportTable wrote for this block.
        TableNo = br.ReadInt32
        For i = 1 To TableNo

            Dim bi As BusinessObjects.BusinessItem = Nothing
            TableSize = br.ReadInt32()

            ' Zero-length entries, which ExportTable writes for rows it could not open, have no
            ' bytes to read and are only counted.
            If (TableSize > 0) Then

                ' Reading exactly TableSize bytes leaves the outer reader at the next entry, even
                ' if importing this item fails.
                b = br.ReadBytes(TableSize)

                Try

                    Dim ms As New System.IO.MemoryStream(b)
                    Dim br2 As New System.IO.BinaryReader(ms)
                    ' Errors from Portal.Import are traced here; the entry then counts as not
                    ' imported.
                    Try
                        ' The import reads only from the entry's own reader, br2, so a malformed
                        ' entry cannot move the position of br.
                        bi = Me.Portal.Import(br2, Me, True)
                    Catch exImport As Exception
                        Me.Portal.Trace.UserTrace(exImport, Me)
                    End Try

                    If bi IsNot Nothing Then
                        System.Console.WriteLine("imported: " & bi.GUID)
                        ' For example, if the imported item has ID 4711 and GetOldIDs recorded
                        ' 4711, the removal below drops it and cleanup will not touch it. When no
                        ' item is returned, the key looked up is 0.
                        JustImportedOldID = bi.ID
                    Else
                        JustImportedOldID = 0
                    End If

                    Try
                        bi.Close()
                    Catch

                    End Try

                    br2.Close()
                    ms.Close()

                    'remove from list
                    If HTIDs.ContainsKey(JustImportedOldID) Then
                        HTIDs.Remove(JustImportedOldID)
                    End If


                Catch ex As Exception
                    Try
                        bi.Close()
                    Catch
                    End Try

                    ' Failures outside Portal.Import are traced, and the loop moves on to the next
                    ' entry.
                    Me.Portal.Trace.UserTrace(ex, Me)

                End Try

            End If

            CurrentCount += 1
            Me.Application.StatusProgressPercent = CurrentCount / TotalCount * 100

        Next
    End Sub

    ''' <summary>
    ''' Copies every dependent item that LoopTables finds for this solution's GUID. No writer is
    ''' passed, so only CopyTable runs and nothing is written.
    ''' </summary>
    Protected Overrides Sub OnCopy(ByVal FromItem As BusinessObjects.BusinessItem)
        LoopTables(True, Nothing)
    End Sub

    ''' <summary>
    ''' Copies each row's item, points the copy's solution GUID property at this solution and saves
    ''' it. The source is closed before the copy is saved. A row that cannot be opened is skipped
    ''' but still counted.
    ''' </summary>
    Private Sub CopyTable(ByVal tb As Tools.Table, ByVal IDColumn As String, ByRef CurrentCount As Integer, ByVal TotalCount As Integer)

        For i As Integer = 0 To tb.RowCount - 1

            Dim bi As BusinessObjects.BusinessItem = Nothing

            Try
                bi = OpenItem(CType(tb.GetValue(i, IDColumn), Long))
            Catch
                Try
                    bi.Close()
                Catch

                End Try
            End Try

            If bi IsNot Nothing Then
                ' The copy is taken while the source is still open. Only biCopy is saved, carrying
                ' this solution's GUID.
                Dim biCopy As BusinessItem = bi.Copy()
                bi.Close()
                ' Stream groups keep the solution in BusinessSolutionGUID. Other groups derive the
                ' property name from the ID column by dropping its last three characters and
                ' appending _BusinessSolution_Guid. For example, Translation_ID gives
                ' Translation_BusinessSolution_Guid and PortalStorageGroup_ID gives
                ' PortalStorageGroup_BusinessSolution_Guid.
                Dim SolPropName As String = "BusinessSolutionGUID"
                If IDColumn <> "Stream_ID" Then
                    SolPropName = IDColumn.Substring(0, IDColumn.Length - 3) & "_BusinessSolution_Guid"
                End If
                biCopy.Properties(SolPropName).Value = Me.GUID
                biCopy.Save()
                biCopy.Close()
            End If

            CurrentCount += 1
            Me.Application.StatusProgressPercent = CurrentCount / TotalCount * 100

        Next

    End Sub

    ''' <summary>
    ''' Gathers the twelve item groups of this solution and adds their row counts into TotalItems.
    ''' It then walks the groups in a fixed order, copying each item when Copy is True and otherwise
    ''' exporting it to bw. When a writer is given, the total is written before the first group,
    ''' matching the count OnImport reads after its leading byte.
    ''' </summary>
    Private Sub LoopTables(ByVal Copy As Boolean, ByVal bw As System.IO.BinaryWriter)
        Dim TotalItems As Integer
        Dim CurrentCount As Integer

        'first get nr of items
        Try
            Application.Hourglass()
            Application.StatusProgressVisible = True
            Application.StatusProgressText = "gathering information"

            Dim S As String

            S = "SELECT Stream_Stream0, Stream_ID "
            S = S & "FROM tbw2Items INNER JOIN "
            S = S & "tbw2Streams ON tbw2Items.Item_ID = tbw2Streams.Stream_ID "
            ' Unlike the later stream queries, this join uses Stream_ID instead of Stream_BOID, so
            ' the three GUIDs are compared with the item row of each stream itself.
            S = S & "WHERE (tbw2Items.Item_Guid = '6757bd16-bb73-4418-96b9-0371e087edee' OR tbw2Items.Item_Guid = '36c4a51a-a5ca-42df-beea-e36eb787b30e' OR tbw2Items.Item_Guid = '8c3adf7f-389e-4833-8da8-2821735f367e')"

            Dim tbObjects As Tools.Table = GetTable(S)
            tbObjects = tbObjects.ExtractStreamColumns()

            ' As in GetOldIDs, the solution filter needs the unpacked stream columns, so it is
            ' applied in memory.
            tbObjects.Filters.Add(tbObjects.Columns.Column("BusinessSolutionGUID").Index, FilterOperator.equal, Me.GUID, False)
            tbObjects.Filters.Filter()
            TotalItems += tbObjects.RowCount


            S = "SELECT tbw2Translations.Translation_ID "
            S = S & "FROM tbw2Items INNER JOIN "
            S = S & "tbw2Translations ON tbw2Items.Item_ID = tbw2Translations.Translation_BOID "
            S = S & "WHERE (tbw2Items.Item_Guid = '8c3adf7f-389e-4833-8da8-2821735f367e' OR tbw2Items.Item_Guid = '36c4a51a-a5ca-42df-beea-e36eb787b30e') AND (tbw2Translations.Translation_BusinessSolution_Guid = '" & Me.GUID & "')"

            Dim tbTranslations As Tools.Table = GetTable(S)
            TotalItems += tbTranslations.RowCount

            S = "SELECT Stream_Stream0, Stream_ID "
            S = S & "FROM tbw2Items INNER JOIN "
            S = S & "tbw2Streams ON tbw2Items.Item_ID = tbw2Streams.Stream_BOID "
            S = S & "WHERE (tbw2Items.Item_Guid = '957f6f11-c47e-4237-aab4-8cf31318fd22')"
            Dim tbBusinessObjectGroups As Tools.Table = GetTable(S)
            tbBusinessObjectGroups = tbBusinessObjectGroups.ExtractStreamColumns()
            tbBusinessObjectGroups.Filters.Add(tbBusinessObjectGroups.Columns.Column("BusinessSolutionGUID").Index, FilterOperator.equal, Me.GUID, False)
            tbBusinessObjectGroups.Filters.Filter()

            TotalItems += tbBusinessObjectGroups.RowCount

            S = "SELECT tbw2PortalStorageGroups.PortalStorageGroup_ID "
            S = S & "FROM tbw2Items INNER JOIN "
            S = S & "tbw2PortalStorageGroups ON tbw2Items.Item_ID = tbw2PortalStorageGroups.PortalStorageGroup_BOID "
            S = S & "WHERE (tbw2Items.Item_Guid = 'c88b82d7-97da-4be1-95d3-268950cc8be3') AND (tbw2PortalStorageGroups.PortalStorageGroup_BusinessSolution_Guid = '" & Me.GUID & "')"

            Dim tbStorageGroups As Tools.Table = GetTable(S)
            TotalItems += tbStorageGroups.RowCount

            S = "SELECT Stream_Stream0, Stream_ID "
            S = S & "FROM tbw2Items INNER JOIN "
            S = S & "tbw2Streams ON tbw2Items.Item_ID = tbw2Streams.Stream_BOID "
            S = S & "WHERE (tbw2Items.Item_Guid = '6757bd16-bb73-4418-96b9-0371e087edee')"
            Dim tbObjects1 As Tools.Table = GetTable(S)
            tbObjects1 = tbObjects1.ExtractStreamColumns()
            tbObjects1.Filters.Add(tbObjects1.Columns.Column("BusinessSolutionGUID").Index, FilterOperator.equal, Me.GUID, False)
            tbObjects1.Filters.Filter()
            TotalItems += tbObjects1.RowCount

            S = "SELECT Stream_Stream0, Stream_ID "
            S = S & "FROM tbw2Items INNER JOIN "
            S = S & "tbw2Streams ON tbw2Items.Item_ID = tbw2Streams.Stream_BOID "
            S = S & "WHERE (tbw2Items.Item_Guid = '3231470f-6b50-41a5-827b-26280d49c25d')"
            Dim tbPatterns1 As Tools.Table = GetTable(S)
            tbPatterns1 = tbPatterns1.ExtractStreamColumns()
            tbPatterns1.Filters.Add(tbPatterns1.Columns.Column("BusinessSolutionGUID").Index, FilterOperator.equal, Me.GUID, False)
            tbPatterns1.Filters.Filter()
            TotalItems += tbPatterns1.RowCount

            S = "SELECT Stream_Stream0, Stream_ID "
            S = S & "FROM tbw2Items INNER JOIN "
            S = S & "tbw2Streams ON tbw2Items.Item_ID = tbw2Streams.Stream_BOID "
            S = S & "WHERE (tbw2Items.Item_Guid = 'a7c63bd7-ce6a-40c9-825c-220ea34903b1')"
            Dim tbAssemblies As Tools.Table = GetTable(S)
            tbAssemblies = tbAssemblies.ExtractStreamColumns()
            tbAssemblies.Filters.Add(tbAssemblies.Columns.Column("BusinessSolutionGUID").Index, FilterOperator.equal, Me.GUID, False)
            tbAssemblies.Filters.Filter()
            TotalItems += tbAssemblies.RowCount

            S = "SELECT tbw2Images.Image_ID "
            S = S & "FROM tbw2Items INNER JOIN "
            S = S & "tbw2Images ON tbw2Items.Item_ID = tbw2Images.Image_BOID "
            S = S & "WHERE (tbw2Items.Item_Guid = '667ccc9e-fa23-4c67-9a15-207d7dd111ed') AND (tbw2Images.Image_BusinessSolution_Guid = '" & Me.GUID & "')"
            Dim tbImages As Tools.Table = GetTable(S)
            TotalItems += tbImages.RowCount

            S = "SELECT tbw2Roles.Role_ID "
            S = S & "FROM tbw2Items INNER JOIN "
            S = S & "tbw2Roles ON tbw2Items.Item_ID = tbw2Roles.Role_BOID "
            S = S & "WHERE (tbw2Items.Item_Guid = '1c642167-1e80-4a0f-8524-7ddbf81bb0df') AND (tbw2Roles.Role_BusinessSolution_Guid = '" & Me.GUID & "')"

            Dim tbRoles As Tools.Table = GetTable(S)
            TotalItems += tbRoles.RowCount

            S = "SELECT tbw2SecurityGroups.SecurityGroup_ID "
            S = S & "FROM tbw2Items INNER JOIN "
            S = S & "tbw2SecurityGroups ON tbw2Items.Item_ID = tbw2SecurityGroups.SecurityGroup_BOID "
            S = S & "WHERE (tbw2Items.Item_Guid = 'd171645c-c9f0-48e1-85b1-6f0153a7f492') AND (tbw2SecurityGroups.SecurityGroup_BusinessSolution_Guid = '" & Me.GUID & "')"

            Dim tbSecurityGroups As Tools.Table = GetTable(S)
            TotalItems += tbSecurityGroups.RowCount

            S = "SELECT tbw2SecurityGroupsMembers.SecurityGroupMember_ID "
            S = S & "FROM tbw2Items INNER JOIN "
            S = S & "tbw2SecurityGroupsMembers ON tbw2Items.Item_ID = tbw2SecurityGroupsMembers.SecurityGroupMember_BOID "
            S = S & "WHERE (tbw2Items.Item_Guid = 'cb513145-51ce-4838-b310-e96816679a96') AND (tbw2SecurityGroupsMembers.SecurityGroupMember_BusinessSolution_Guid = '" & Me.GUID & "')"

            Dim tbSecurityGroupMembers As Tools.Table = GetTable(S)
            TotalItems += tbSecurityGroupMembers.RowCount

            S = "SELECT tbw2RolesSecuritySettings.RoleSecurity_ID "
            S = S & "FROM tbw2Items INNER JOIN "
            S = S & "tbw2RolesSecuritySettings ON tbw2Items.Item_ID = tbw2RolesSecuritySettings.RoleSecurity_BOID "
            S = S & "WHERE (tbw2Items.Item_Guid = '5f78a63b-a24e-45a2-9835-aeada917f64e') AND (tbw2RolesSecuritySettings.RoleSecurity_BusinessSolution_Guid = '" & Me.GUID & "')"
            Dim tbRoleSecuritySettings As Tools.Table = GetTable(S)
            TotalItems += tbRoleSecuritySettings.RowCount

            ' Without a writer, as in the copy case, the total is used only for progress.
            If bw IsNot Nothing Then
                bw.Write(TotalItems)
            End If

            ' Every group below shares the same CurrentCount, so progress runs from 0 to 100
            ' across all twelve groups. This order also defines the stream layout that OnImport
            ' expects.
            Application.StatusProgressText = "exporting BusinessObject"
            If Copy Then
                CopyTable(tbObjects, "Stream_ID", CurrentCount, TotalItems)
            Else
                ExportTable(tbObjects, bw, "Stream_ID", CurrentCount, TotalItems)
            End If

            Application.StatusProgressText = "exporting Translations"
            If Copy Then
                CopyTable(tbTranslations, "Translation_ID", CurrentCount, TotalItems)
            Else
                ExportTable(tbTranslations, bw, "Translation_ID", CurrentCount, TotalItems)
            End If

            Application.StatusProgressText = "exporting BusinessObjectGroups"
            If Copy Then
                CopyTable(tbBusinessObjectGroups, "Stream_ID", CurrentCount, TotalItems)
            Else
                ExportTable(tbBusinessObjectGroups, bw, "Stream_ID", CurrentCount, TotalItems)
            End If

            Application.StatusProgressText = "exporting StorageGroups"
            If Copy Then
                CopyTable(tbStorageGroups, "PortalStorageGroup_ID", CurrentCount, TotalItems)
            Else
                ExportTable(tbStorageGroups, bw, "PortalStorageGroup_ID", CurrentCount, TotalItems)
            End If

            Application.StatusProgressText = "exporting BusinessObjects"
            If Copy Then
                CopyTable(tbObjects1, "Stream_ID", CurrentCount, TotalItems)
            Else
                ExportTable(tbObjects1, bw, "Stream_ID", CurrentCount, TotalItems)
            End If

            Application.StatusProgressText = "exporting Patterns"
            If Copy Then
                CopyTable(tbPatterns1, "Stream_ID", CurrentCount, TotalItems)
            Else
                ExportTable(tbPatterns1, bw, "Stream_ID", CurrentCount, TotalItems)
            End If

            Application.StatusProgressText = "exporting Assemblies"
            If Copy Then
                CopyTable(tbAssemblies, "Stream_ID", CurrentCount, TotalItems)
            Else
                ExportTable(tbAssemblies, bw, "Stream_ID", CurrentCount, TotalItems)
            End If

            Application.StatusProgressText = "exporting Images"
            If Copy Then
                CopyTable(tbImages, "Image_ID", CurrentCount, TotalItems)
            Else
                ExportTable(tbImages, bw, "Image_ID", CurrentCount, TotalItems)
            End If

            Application.StatusProgressText = "exporting Roles"
            If Copy Then
                CopyTable(tbRoles, "Role_ID", CurrentCount, TotalItems)
            Else
                ExportTable(tbRoles, bw, "Role_ID", CurrentCount, TotalItems)
            End If

            Application.StatusProgressText = "exporting SecurityGroups"
            If Copy Then
                CopyTable(tbSecurityGroups, "SecurityGroup_ID", CurrentCount, TotalItems)
            Else
                ExportTable(tbSecurityGroups, bw, "SecurityGroup_ID", CurrentCount, TotalItems)
            End If

            Application.StatusProgressText = "exporting SecurityGroupMembers"
            If Copy Then
                CopyTable(tbSecurityGroupMembers, "SecurityGroupMember_ID", CurrentCount, TotalItems)
            Else
                ExportTable(tbSecurityGroupMembers, bw, "SecurityGroupMember_ID", CurrentCount, TotalItems)
            End If

            Application.StatusProgressText = "exporting RoleSecuritySettings"
            If Copy Then
                CopyTable(tbRoleSecuritySettings, "RoleSecurity_ID", CurrentCount, TotalItems)
            Else
                ExportTable(tbRoleSecuritySettings, bw, "RoleSecurity_ID", CurrentCount, TotalItems)
            End If

            ' A Return inside the Try block still runs the Finally block, which resets the
            ' progress display and the hourglass.
            Return
        Finally
            Application.StatusProgressVisible = False
            Application.EndHourglass()
        End Try


    End Sub

    ''' <summary>
    ''' Attaches menus and toolbar buttons once the host controls exist. It relies on OnCreate
    ''' having registered ObjectImport, the two Excel menus and m_MenuBusinessObjects.
    ''' </summary>
    Protected Overrides Sub OnLayout()
        MyBase.OnLayout()
        ' Cache change events are handled only from this point on, after layout.
        m_app = Me.Application

        Dim tg As TreeGrid = CType(Host("TreeGridBusinessObjects"), TreeGrid)

        tg.RowContextMenu = m_MenuBusinessObjects

        Dim tb As Controls.ToolBar
        tb = tg.ToolBar
        ' The grid's NewItem action is routed to the wizard in OnControlEvent, so only the
        ' button's tooltip key is replaced here.
        If tb.Exists("NewItem") Then
            tb("NewItem").SetToolTipTextKey("TTTOpenBusinessObjectWizard")
        End If

        ' AddCell returns the index of a new toolbar cell, and buttons added with that index are
        ' placed in it. Refresh applies the additions.
        m_privateCellTGBO = tb.AddCell(False)
        tb.Add(Menus("ObjectImport"), False, m_privateCellTGBO)

        tb.Refresh()

        tb = CType(Host("TGTranslations"), TreeGrid).ToolBar
        m_privateCellTGTranslations = tb.AddCell(False)
        tb.Add(Menus("ExportTranslationsViaExcel"), False, m_privateCellTGTranslations)
        tb.Add(Menus("ImportTranslationsViaExcel"), False, m_privateCellTGTranslations)
        tb.Refresh()
    End Sub

    ''' <summary>
    ''' Matches menu keys case-insensitively. OnControlEvent also calls this method directly with
    ''' NewBusinessObject, which matches the newbusinessobject branch once lowered.
    ''' </summary>
    Protected Overrides Sub OnMenuItemClick(ByVal sender As System.String, ByVal Button As System.Windows.Forms.MouseButtons)
        Select Case sender.ToLower(Globalization.CultureInfo.InvariantCulture)
            Case "newbusinessobject"
                'New wizard
                Dim wizard As BusinessObjects.CreateBusinessObjectWizard = CType(CreateItem("4b72177c-a6d5-4eab-8f68-304a4a28b082"), BusinessObjects.CreateBusinessObjectWizard)
                ' The handler is attached only while the modal dialog is shown, so the exit button
                ' sets m_WizardCancelled for this run only.
                AddHandler wizard.ControlEvent, AddressOf WizardControlEventHandler
                wizard.ShowDialog()
                RemoveHandler wizard.ControlEvent, AddressOf WizardControlEventHandler

                ' Items are created only when the wizard's Button property is 1; any other value
                ' just closes the wizard.
                If CType(wizard.Properties("Button").Value, Integer) = 1 Then
                    Application.DoEvents(True)

                    Dim tg As TreeGrid = CType(Host("TreeGridBusinessObjects"), TreeGrid)
                    ' Grid updates are suspended while the items are created, and a single
                    ' RefreshData reloads them afterwards.
                    tg.UpdateEnabled = False
                    CreateBusinessObjects(wizard.GetSelected)
                    tg.UpdateEnabled = True
                    tg.RefreshData()

                End If
                wizard.Close()
            Case "createitem"
                'create a new item with a assigned dialog
                Dim biSelected As BusinessItem = MyBase.CreateItem(CType(CType(Host("TreeGridBusinessObjects"), TreeGrid).InnerTable.Columns.Column("Stream_ID").Value, Long))
                ' CreateItem receives the Stream_ID of the grid's current row, so the new item is
                ' of the type selected there. AllowHide is set after Show.
                biSelected.Show()
                biSelected.Host.AllowHide = True
            Case "exporttranslationsviaexcel"
                ExportTranslationsViaExcel()
            Case "importtranslationsviaexcel"
                ImportTranslationsViaExcel()
            Case "editlayoutbusinessobject"
                Dim si As Infos.BusinessSolutionInfo = Me.Portal.ConfigurationInfo.BusinessSolutionInfos(Me.ID)
                ' For external solutions only the owner may edit layouts. Anyone else gets a
                ' BW2SecurityException raised inside ExecuteAsInteractive, and the menu action
                ' stops.
                If si.Type = Infos.BusinessSolutionInfo.BusinessSolutionType.External AndAlso Not si.IsSolutionOwner(Me.Portal.User.GUID) Then
                    ExecuteAsInteractive(Sub(i As IInteractive) Throw New BW2SecurityException("no write permission"))
                    Exit Sub
                End If
                si = Nothing
                Dim tb1 As Table
                tb1 = CType(Host("TreeGridBusinessObjects"), TreeGrid).InnerTable
                Dim EditLayoutItem As BusinessItem

                EditLayoutItem = MyBase.CreateItem(CType(tb1.Columns.Column("Stream_ID").Value, Long))
                If EditLayoutItem IsNot Nothing Then
                    ' The item opens in edit mode, and EditLayoutItem_LeaveEditmode closes it when
                    ' edit mode ends.
                    EditLayoutItem.m_OpenInEditMode = True
                    EditLayoutItem.Show()
                    EditLayoutItem.Host.Editmode = True
                    AddHandler EditLayoutItem.LeaveEditmode, AddressOf EditLayoutItem_LeaveEditmode
                End If
            Case "editbrowselayoutbusinessobject"
                Dim si As Infos.BusinessSolutionInfo = Me.Portal.ConfigurationInfo.BusinessSolutionInfos(Me.ID)
                If si.Type = Infos.BusinessSolutionInfo.BusinessSolutionType.External AndAlso Not si.IsSolutionOwner(Me.Portal.User.GUID) Then
                    ExecuteAsInteractive(Sub(i As IInteractive) Throw New BW2SecurityException("no write permission"))
                    Exit Sub
                End If
                si = Nothing
                Dim tb1 As Table
                tb1 = CType(Host("TreeGridBusinessObjects"), TreeGrid).InnerTable
                Dim EditLayoutItem As BrowseItem = CreateBrowseItem()
                EditLayoutItem.m_OpenInEditMode = True
                ' The browse layout is looked up by the GUID that belongs to the current row's
                ' Stream_ID.
                EditLayoutItem.SetBrowseGUID(Me.Portal.ConfigurationInfo.GetGUIDFromID(CType(tb1.Columns.Column("Stream_ID").Value, Long)))
                EditLayoutItem.Show()
                EditLayoutItem.LayoutItem.Host.Editmode = True
            Case "objectimport"
                Dim OpenFileDialog1 As New System.Windows.Forms.OpenFileDialog
                ' Several BW2Item files can be chosen, and the dialog starts in the Exports folder
                ' under the application's startup path.
                OpenFileDialog1.Multiselect = True
                OpenFileDialog1.CheckFileExists = True
                OpenFileDialog1.DereferenceLinks = True
                OpenFileDialog1.CheckPathExists = True
                OpenFileDialog1.AddExtension = True
                OpenFileDialog1.RestoreDirectory = True
                OpenFileDialog1.InitialDirectory = Application.StartupPath & "\Exports\"
                OpenFileDialog1.Filter = "bw2 Businessitem (*.BW2Item)|*.BW2Item"
                OpenFileDialog1.DefaultExt = "BW2Item"
                If OpenFileDialog1.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
                    Dim i As Integer
                    For i = 0 To OpenFileDialog1.FileNames.GetUpperBound(0)
                        Application.DoEvents(True)
                        ' Each file is imported into this solution in turn, with pending UI events
                        ' processed between files. The grid is refreshed once, after the last
                        ' file.
                        Me.Portal.Import(OpenFileDialog1.FileNames(i), Me)
                    Next
                    CType(Host("TreeGridBusinessObjects"), TreeGrid).RefreshData()
                End If
        End Select
    End Sub

    ''' <summary>
    ''' Handles three kinds of grid event. RefreshingData fills a BW2OverriddenObject flag for each
    ''' row, QueryMenuItemEnabled decides whether New, Delete and Open are available, and the
    ''' NewItem menu of TreeGridBusinessObjects is redirected to the creation wizard.
    ''' </summary>
    Protected Overrides Sub OnControlEvent(ByVal sender As OblaTec.BW2Browser.Forms.Control, ByVal e As OblaTec.BW2Browser.Forms.ControlEventArg)
        If TypeOf sender Is TreeGrid AndAlso e.Name = "RefreshingData" Then

            Dim ev As TreeGrid.RefreshingData = CType(e, TreeGrid.RefreshingData)

            Dim newColumnIndex As Integer

            ' The column is looked up by name first, so a second refresh reuses the existing
            ' column instead of adding a duplicate.
            If ev.Table.Columns("BW2OverriddenObject") Then
                newColumnIndex = ev.Table.Columns.Column("BW2OverriddenObject").Index
            Else
                newColumnIndex = ev.Table.Columns.Add("BW2OverriddenObject", DataTypeEnum.tBoolean).Index
            End If

            Dim idColumn As String = CType(sender, TreeGrid).IDColumn

            ' Grids without an ID column leave the new column unset.
            If idColumn <> "" Then
                ' An exception stops filling the remaining rows without reporting an error; rows
                ' already set keep their values.
                Try
                    For i As Integer = 0 To ev.Table.RowCount - 1
                        Dim objID As Long = CLng(ev.Table.GetValue(i, idColumn))
                        ' Each row's ID is looked up in Portal.OverrideCache, and the result is
                        ' stored as the row's boolean flag.
                        ev.Table.SetValue(i, newColumnIndex, Portal.OverrideCache(objID))
                    Next
                Catch ex As Exception

                End Try
            End If

        End If
        If TypeOf sender Is TreeGrid AndAlso TypeOf e Is TreeGrid.QueryMenuItemEnabled Then
            Dim qme As TreeGrid.QueryMenuItemEnabled = CType(e, TreeGrid.QueryMenuItemEnabled)
            ' The role check guards only the exceptions below; the read-only block after it
            ' applies to every user.
            If Portal.User.IsInRole("819a0c28-d301-4ba4-a4cd-eb82ff23618a") Then
                'Solution Development
                Select Case qme.Key
                    Case "OpenItem"
                        'no solution changes when in creating mode
                        If [ReadOnly] Then
                            ' In read-only mode, Open stays available only in the grids named
                            ' here, and only when the grid has rows. For any other grid, Exit
                            ' Select falls through to the read-only block, which disables Open.
                            If sender.Name <> "TGTranslations" _
                            AndAlso sender.Name <> "TreeGridImages" _
                            AndAlso sender.Name <> "TGAutoNumbers" _
                            AndAlso sender.Name <> "TGGlobalRules" _
                            AndAlso sender.Name <> "TGDefaultValues" _
                            AndAlso sender.Name <> "TGRegistry" _
                            AndAlso sender.Name <> "TGImportTemplates" _
                            AndAlso sender.Name <> "TGSQLTemplates" _
                            AndAlso sender.Name <> "TGCubes" _
                            AndAlso sender.Name <> "TGAssemblies" Then
                                Exit Select
                            End If
                            qme.Handled = True
                            qme.Return = CBool(CType(sender, TreeGrid).InnerTable.RowCount > 0)
                            ' Exit Sub skips the read-only block below, which would otherwise set
                            ' Return to False.
                            Exit Sub
                        Else
                            ' When the solution is editable, only TGCustomSettings is restricted:
                            ' Open is disabled when the current row's solution GUID differs from
                            ' this solution's GUID.
                            If sender.Name <> "TGCustomSettings" Then
                                Exit Select
                            End If
                            Dim tgcs As TreeGrid = CType(sender, TreeGrid)
                            If CStr(tgcs.InnerTable.GetValue(tgcs.InnerTable.CurrentRowIndex, "Translation_BusinessSolution_GUID")) <> Me.GUID Then
                                qme.Handled = True
                                qme.Return = False
                            End If
                        End If
                    ' For example, a read-only solution with TGGlobalRules gets Handled True and
                    ' Return True. The same solution with any unlisted grid leaves the Select, and
                    ' the read-only block then returns False. An editable solution always leaves
                    ' the Select here.
                    Case "NewItem"
                        'no solution changes when in creating mode
                        If Not [ReadOnly] OrElse (sender.Name <> "TGGlobalRules" _
                        AndAlso sender.Name <> "TGDefaultValues" _
                        AndAlso sender.Name <> "TGImportTemplates") Then
                            Exit Select
                        End If
                        qme.Handled = True
                        qme.Return = True
                        Exit Sub
                    Case "DeleteItem"
                        ' Delete follows the same pattern as Open, but in read-only mode only
                        ' TGGlobalRules, TGDefaultValues and TGImportTemplates keep it, and only
                        ' when they have rows.
                        If [ReadOnly] Then
                            If sender.Name <> "TGGlobalRules" _
                            AndAlso sender.Name <> "TGDefaultValues" _
                            AndAlso sender.Name <> "TGImportTemplates" Then
                                Exit Select
                            End If
                            qme.Handled = True
                            qme.Return = CBool(CType(sender, TreeGrid).InnerTable.RowCount > 0)
                            Exit Sub
                        Else
                            If sender.Name <> "TGCustomSettings" Then
                                Exit Select
                            End If
                            Dim tgcs As TreeGrid = CType(sender, TreeGrid)
                            If CStr(tgcs.InnerTable.GetValue(tgcs.InnerTable.CurrentRowIndex, "Translation_BusinessSolution_GUID")) <> Me.GUID Then
                                qme.Handled = True
                                qme.Return = False
                            End If
                        End If
                End Select
            End If
            ' Reached by any QueryMenuItemEnabled not already answered with Exit Sub: a read-only
            ' solution disables New, Delete and Open.
            If Me.ReadOnly Then
                Select Case qme.Key
                    Case "NewItem", "DeleteItem", "OpenItem"
                        qme.Handled = True
                        qme.Return = False
                        Exit Sub
                End Select
            End If
        End If
        ' The NewItem menu of TreeGridBusinessObjects runs the creation wizard instead. The event
        ' is marked handled unless the wizard was left with its exit button.
        If e.Name = "MenuItem.NewItem" AndAlso sender.Name = "TreeGridBusinessObjects" Then
            m_WizardCancelled = False
            OnMenuItemClick("NewBusinessObject", System.Windows.Forms.MouseButtons.Left)
            e.Handled = Not m_WizardCancelled
        ElseIf sender.Name = "TGRegistry" AndAlso TypeOf e Is TreeGrid.RefreshingData Then
            ' Registry rows have their display values translated each time the grid refreshes.
            UserRegistryEntryOverview.TranslateDisplayValue(Me.Portal, CType(e, TreeGrid.RefreshingData).Table)
        End If
    End Sub

#Region "Solution Functionality"

    ''' <summary>
    ''' Exports this solution's translations to Excel with one column per caption slot. ItemGUID is
    ''' the key that ImportTranslationsViaExcel uses to match rows. ItemBOCode is the first caption
    ''' of the translation registered for the owning business object.
    ''' </summary>
    Private Sub ExportTranslationsViaExcel()
        Dim Sql As String

        Sql = "SELECT ItemInfo.Item_GUID AS ItemGUID, BOInfo.Translation_Caption01 As ItemBOCode, Item.Translation_Active, Item.Translation_Code "

        ' With a CaptionCount of 3, the columns Translation_Caption01, Translation_Caption02 and
        ' Translation_Caption03 are added; Format pads each number to two digits.
        For j As Integer = 1 To Me.Portal.Translation.CaptionCount
            Sql = Sql & ", Item.Translation_Caption" & Format(j, "00")
        Next

        Sql = Sql & ", Item.Translation_Remarks "

        Sql = Sql & " FROM tbw2Translations As Item INNER JOIN tbw2Items As ItemInfo ON ItemInfo.Item_ID = Item.Translation_ID "
        Sql = Sql & " INNER JOIN tbw2Items As ItemBOInfo ON ItemBOInfo.Item_ID = Item.Translation_BOID "
        ' The BusinessObject_ prefix matches the hidden key that CreateBusinessObjects gives each
        ' business object's translation. A row whose business object has no such translation is
        ' dropped by the inner join.
        Sql = Sql & " INNER JOIN tbw2Translations As BOInfo ON BOInfo.Translation_Code = 'BusinessObject_' + CONVERT(nvarchar(200), ItemBOInfo.Item_GUID)"
        Sql = Sql & " WHERE Item.Translation_BusinessSolution_Guid = '" & Me.GUID & "'"
        Sql = Sql & " AND Item.Translation_BOID IN (" & m_AllowedTranslationBOIDsExpression & ")"
        Sql = Sql & " ORDER BY Item.Translation_Code "

        Dim ee As ExcelExport = New ExcelExport(Me, Sql)
        ee.Export()

    End Sub

    Private Sub ImportTranslationsViaExcel()
        ' Rows are matched by the ItemGUID column that ExportTranslationsViaExcel writes.
        Dim ei As ExcelImport = New ExcelImport(Me, "ItemGUID")
        ei.Import(1, 1, 2)
    End Sub

    ''' <summary>
    ''' Removes its own handler before closing, so the closed item keeps no handler pointing at this
    ''' solution.
    ''' </summary>
    Private Sub EditLayoutItem_LeaveEditmode(ByVal sender As BusinessItem)
        RemoveHandler sender.LeaveEditmode, AddressOf EditLayoutItem_LeaveEditmode
        sender.Close()
    End Sub

    ''' <summary>
    ''' Turns the wizard's exit button into a cancel: it records the cancellation, then clicks
    ''' ButtonCancel in the same container.
    ''' </summary>
    Private Sub WizardControlEventHandler(ByVal sender As OblaTec.BW2Browser.Forms.Control, ByVal e As OblaTec.BW2Browser.Forms.ControlEventArg)
        If sender.Name = "ButtonExitWizard" AndAlso e.Name = "Click" Then
            m_WizardCancelled = True
            CType(sender.Container("ButtonCancel"), Controls.Button).DoClick()
        End If
    End Sub

    <CallableAction(CallableActionMode.None)> _
    Public Sub ExportSolution()

        Me.Portal.ExportSolution(Me.GUID)

    End Sub

    <CallableAction(CallableActionMode.None)> _
    Public Sub DeleteSolution()
        ' Runs only after the user confirms. Every deletion below is queued in one script and
        ' executed in one transaction.
        If Me.ActionCallerInfo.IsToInvokeMsgBox("DeleteEntireSolution", "Delete", MessageBoxStyle.Critical) Then

            Me.Application.Hourglass()

            Try
                Dim dbs As DBScript = Me.Portal.CreateDBScript
                dbs.AddBeginTransaction()
                dbs.AddCommitAllTransactionsOnExecute()

                Dim boic As Infos.BusinessObjectInfos = Me.Portal.ConfigurationInfo.BusinessObjectInfos
                ' First pass: each business object info that belongs to this solution has all its
                ' items deleted, selected by Item_BOID.
                For i As Integer = 0 To boic.Count - 1

                    If boic.GetItem(i).BusinessSolutionGUID = Me.GUID Then

                        ' The timeout grows by 10000 for each matching object. For example, three
                        ' objects here and two in the second pass add 50000 to the script's
                        ' starting timeout.
                        dbs.Timeout += 10000

                        DeleteBusinessItems(dbs, boic.GetItem(i), "SELECT Item_ID FROM tbw2Items WHERE Item_BOID=" & boic.GetItem(i).ID, "tbw2Items")

                    End If

                Next

                boic = Nothing

                boic = Me.Portal.ConfigurationInfo.BusinessObjectInfos

                For i As Integer = 0 To boic.Count - 1

                    ' Second pass: objects of one fixed solution GUID are handled only if they
                    ' have a solution GUID property, and only their rows whose property equals
                    ' this solution's GUID are deleted.
                    If boic.GetItem(i).BusinessSolutionGUID = "d09c0f31-f7ca-4d8a-8dbc-a4df3b137ea7" Then

                        dbs.Timeout += 10000

                        Dim spn As String = boic.GetItem(i).GetSolutionGuidPropertyName

                        If spn <> "" Then

                            Dim t_name As String = boic.GetItem(i).PropertyInfos(spn).m_Table
                            ' The query selects the table's ID column where the solution property
                            ' matches and the BOID column equals this object's ID. It becomes the
                            ' IDSelect passed to DeleteBusinessItems.
                            Dim sQuery As String = "SELECT " & Me.Portal.ConfigurationInfo.GetTableInfo(t_name).IDColumn & " FROM " & t_name & " WHERE " & spn & "='" & Me.GUID & "' AND " & Me.Portal.ConfigurationInfo.GetTableInfo(t_name).BOIDColumn & "=" & boic.GetItem(i).ID

                            DeleteBusinessItems(dbs, boic.GetItem(i), sQuery, t_name)

                        End If

                    End If

                Next

                boic = Nothing

                ' Finally, the solution item itself is removed from tbw2Streams and tbw2Items, and
                ' a delete server event is queued in the same script.
                DeleteObject(dbs, Me.ID, "tbw2Streams")
                Me.PostServerEvent(dbs, ServerEventEnum.DeleteEvent, Portal.User.ID)
                ' Automatic cache updating is turned off because all cached data is reloaded, with
                ' the application's progress bar, once the script has executed.
                dbs.AutomaticCacheUpdate = False

                dbs.Execute()
                Portal.ReloadAllCachedData(Application.ProgressBarProvider)

            Finally
                Application.EndHourglass()
            End Try



        End If

    End Sub

    ''' <summary>
    ''' Creates one stream item per wizard selection, using the key as the item's table name and the
    ''' caption as its code, and adds a hidden translation for each new item. All the new items
    ''' share this solution's default storage group.
    ''' </summary>
    Private Sub CreateBusinessObjects(ByVal Li As ListItems)
        Dim ot As BusinessObjects.BusinessObjectBase
        Dim PortalStorageGroupGUID As String
        Try
            Me.Application.Hourglass()
            Me.Application.StatusProgressPercent = 0
            Me.Application.StatusProgressVisible = True

            Dim S As String
            S = "SELECT tbw2Items.Item_Guid "
            S = S & "FROM tbw2Items INNER JOIN "
            S = S & "tbw2PortalStorageGroups ON tbw2Items.Item_ID = tbw2PortalStorageGroups.PortalStorageGroup_ID "
            S = S & " WHERE PortalStorageGroup_Name LIKE 'default%' AND PortalStorageGroup_BusinessSolution_Guid = '" & Me.GUID & "'"
            Dim tb As Tools.Table = GetTable(S)
            ' The first row whose name starts with default is used. If there is none, the GUID
            ' stays Nothing and is assigned as Nothing.
            If tb.RowCount >= 1 Then
                PortalStorageGroupGUID = CType(tb.GetValue(0, "Item_Guid"), String)
            End If

            For i As Integer = 0 To Li.Count - 1

                Me.Application.StatusProgressText = "creating item " & CStr(i + 1) & "/" & CStr(Li.Count)
                Me.Application.StatusProgressPercent = CDbl((i + 1) / Li.Count * 100)

                Dim MetaName As String = CType(Li.Item(i).Key, String)
                Dim Code As String = Li.Item(i).CurrentCaption

                'cannot create object with key like "BOName(param)". Therefore strip off the "(param)"
                Dim index As Integer = InStr(MetaName, "(")
                If index > 0 Then
                    ' InStr is 1-based: for Orders(x) it returns 7, and Substring(0, 6) leaves
                    ' Orders.
                    MetaName = MetaName.Substring(0, index - 1)
                End If

                'create a Stream
                ot = CType(CreateItem("6757bd16-bb73-4418-96b9-0371e087edee"), BusinessObjects.BusinessObjectBase)

                ot.Properties("Code").Value = Code
                ot.Properties("BusinessSolutionGUID").Value = Me.GUID
                ot.Properties("Stream_BusinessSolution_GUID").Value = Me.GUID
                ot.Properties("PortalStorageGroupGUID").Value = PortalStorageGroupGUID

                ' The ?. operator keeps a Nothing key as Nothing, and Nothing compares equal to an
                ' empty string, so both cases give Type 0 with no tables.
                MetaName = MetaName?.Trim()
                If MetaName = "" Then
                    ot.Properties("Type").Value = CType(0, Long)
                Else
                    ' A non-empty name sets Type 1 and ItemTables, and TablesChanged is called
                    ' after ItemTables is set.
                    ot.Properties("Type").Value = CType(1, Long)
                    ot.Properties("ItemTables").Value = MetaName
                    ot.TablesChanged()

                End If

                ot.Save()
                'save the guid of the new id
                Dim NewGUID As String = ot.GUID
                ' The GUID is read before Close because the translation below needs it.
                ot.Close()

                'also add a translation item under translation control

                Dim ts As BusinessObjects.Translation
                ts = CType(CreateItem("36c4a51a-a5ca-42df-beea-e36eb787b30e"), BusinessObjects.Translation)
                ts.Properties("Translation_BusinessSolution_Guid").Value = Me.GUID
                ts.Properties("Translation_BusinessObject_Guid").Value = NewGUID
                ts.Properties("Translation_Type").Value = "BusinessObject"
                ' ExportTranslationsViaExcel joins on this hidden key, BusinessObject_ followed by
                ' the new GUID, to fetch the object's code.
                ts.SetHiddenKey("BusinessObject_" & NewGUID)
                ts.Properties("Translation_Caption01").Value = Code
                ts.Properties("Translation_Hidden").Value = True
                ts.Save()
                ts.Close()

                Application.DoEvents(True)
            Next

        Finally
            Me.Application.EndHourglass()
            Me.Application.StatusProgressVisible = False
        End Try

    End Sub

    ''' <summary>
    ''' Queues deletion of every item that IDSelect returns. Their mutations, reads, actions, phone
    ''' numbers, e-mail addresses, locks and attachments go first, then each table in boi.Tables
    ''' plus tbw2Items, with IDTable last. Nothing is queued when boi.Tables is empty.
    ''' </summary>
    Private Sub DeleteBusinessItems(ByVal dbs As DBScript, ByVal boi As Infos.BusinessObjectInfo, ByVal IDSelect As String, ByVal IDTable As String)
        If boi.Tables <> "" Then

            Dim TheTables() As String = Split(boi.Tables, ";")

            Dim SQLString As String = IDSelect
            Dim TableControlStr As String

            dbs.AddSelect("Items", SQLString)

            dbs.AddSQL("DELETE FROM tbw2Mutations WHERE Mutation_Item_ID IN (" & SQLString & ")")
            dbs.AddSQL("DELETE FROM tbw2ItemsReads WHERE ItemRead_Item_ID IN (" & SQLString & ")")
            dbs.AddSQL("DELETE FROM tbw2ItemsActions WHERE ItemAction_Item_ID IN (" & SQLString & ")")
            dbs.AddSQL("DELETE FROM tbw2PhoneNumbers WHERE PhoneNumber_Item_ID IN (" & SQLString & ")")
            dbs.AddSQL("DELETE FROM tbw2EmailAddresses WHERE EmailAddress_Item_ID IN (" & SQLString & ")")
            dbs.AddSQL("DELETE FROM tbw2ItemsLocks WHERE ItemLock_Item_ID IN (" & SQLString & ")")
            Me.Portal.Application.FileManager.AttachmentManager.OnDeleteParentItemsSQL(SQLString, dbs)
            ' Grows the array by one slot so that tbw2Items is always deleted too. boi.Tables is
            ' split on semicolons.
            ReDim Preserve TheTables(TheTables.GetUpperBound(0) + 1)
            TheTables(TheTables.GetUpperBound(0)) = "tbw2Items"


            For Each Table As String In TheTables
                ' IDTable is skipped here and deleted last because IDSelect reads from it;
                ' deleting it earlier would empty the subquery for the statements after it. For
                ' Tables T1;T2 and IDTable tbw2Items, the order is T1, T2, then tbw2Items.
                If Not String.Equals(Table, IDTable, System.StringComparison.InvariantCultureIgnoreCase) Then
                    TableControlStr = "DELETE FROM " & Table & " WHERE " & Me.Portal.ConfigurationInfo.GetTableInfo(Table).IDColumn & " IN (" & SQLString & ")"
                    dbs.AddSQL(TableControlStr)
                End If
            Next

            dbs.AddSQL("DELETE FROM " & IDTable & " WHERE " & Me.Portal.ConfigurationInfo.GetTableInfo(IDTable).IDColumn & " IN (" & SQLString & ")")


        End If
    End Sub
    ''' <summary>
    ''' Queues deletion of a single item by ID from the same auxiliary tables as
    ''' DeleteBusinessItems, then from each comma-separated table and from tbw2Items. DeleteSolution
    ''' passes tbw2Streams, which gives deletes from tbw2Streams and then tbw2Items.
    ''' </summary>
    Private Sub DeleteObject(ByVal dbs As DBScript, ByVal id As Long, ByVal tables As String)

        dbs.AddSQL("DELETE FROM tbw2Mutations WHERE Mutation_Item_ID =" & id)
        dbs.AddSQL("DELETE FROM tbw2ItemsReads WHERE ItemRead_Item_ID=" & id)
        dbs.AddSQL("DELETE FROM tbw2ItemsActions WHERE ItemAction_Item_ID=" & id)
        dbs.AddSQL("DELETE FROM tbw2PhoneNumbers WHERE PhoneNumber_Item_ID=" & id)
        dbs.AddSQL("DELETE FROM tbw2EmailAddresses WHERE EmailAddress_Item_ID=" & id)
        dbs.AddSQL("DELETE FROM tbw2ItemsLocks WHERE ItemLock_Item_ID=" & id)
        Me.Portal.Application.FileManager.AttachmentManager.OnDeleteParentItemsSQL(CStr(id), dbs)

        Dim TheTables() As String = Split(tables, ",")
        ' Resizing to Length adds exactly one slot, which is filled with tbw2Items.
        ReDim Preserve TheTables(TheTables.Length)
        TheTables(TheTables.GetUpperBound(0)) = "tbw2Items"

        For Each Table As String In TheTables
            dbs.AddSQL("DELETE FROM " & Table & " WHERE " & Me.Portal.ConfigurationInfo.GetTableInfo(Table).IDColumn & "=" & id)
        Next


    End Sub

#End Region

    ''' <summary>
    ''' For a read-only solution, every action restriction query is answered with Hide.
    ''' </summary>
    Protected Overrides Sub OnQueryActionRestriction(ByVal e As OblaTec.BW2Browser.Forms.ControlEventArg)

        If Me.ReadOnly AndAlso e.Name = "ActionRestrictionQuery" Then
            e("Restriction") = ActionInfo.ActionRestrictionStyle.Hide
            e.Handled = True
        End If

    End Sub

End Class
End Namespace
