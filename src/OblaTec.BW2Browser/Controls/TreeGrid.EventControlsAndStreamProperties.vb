' Implements the deletion, event-control, stream-property and filter parts of the tree grid.
' DeleteItem removes one item through the portal and counts repeated failures by message in
' m_MultipleDeletionExceptions. SetEventControls resolves m_EventControlGUIDs to sibling controls
' and subscribes to their selection events; those handlers invalidate the data only when the
' grid's SQL contains a matching event-control placeholder. The stream-property methods keep
' user-added columns in m_StreamPropertyDefinitionTable, save it as bytes on the item named by
' m_StreamPropertyDefinitionSource, and save the item layout after each change. The filter members
' read the shared filter collections and SQL parts to decide whether the grid counts as filtered.
Imports OblaTec.BW2Browser.Infos
Imports OblaTec.BW2Browser.Forms
Imports OblaTec.BW2Browser.Constants
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Controls.Grid.Filters
Imports OblaTec.BW2Browser.Controls.Grid.TGColumns
Imports OblaTec.BW2Browser.Controls.Grid.TGHeaders

Namespace Controls
Partial Public Class TreeGrid
    Inherits OblaTec.BW2Browser.Forms.Control
    Implements OblaTec.BW2Browser.Forms.IScrollable
    Implements IFilterable
    Implements OblaTec.BW2Browser.Infos.IUpdatableGridInfo


#Region " Declarations "

#End Region

#Region "Methods"

#Region "Delete specifics "

    ''' <summary>
    ''' Deletes one item unless its ID is already in itemDeletedInActionIds, which keeps cyclic
    ''' hierarchies from being deleted twice. Security, PelriVex and cancelled exceptions are
    ''' counted per key, so three items failing with the same security message leave the value 3
    ''' under that message.
    ''' </summary>
    Private Sub DeleteItem(interactive As IInteractive, ByVal ID As Long, ByVal boi As Infos.BusinessObjectInfo, ByVal aci As OblaTec.BW2Browser.BusinessObjects.ActionCallerInfo)
        'Protection against cyclic data
        Try
            ' The ID is recorded only after the portal call returns without throwing, so a failed
            ' item can be tried again later in the same action.
            If Not itemDeletedInActionIds.Contains(ID) Then
                Dim ht As New Hashtable
                ' The caller info reaches the portal only through this hashtable, under the key
                ' "ActionCallerInfo".
                ht("ActionCallerInfo") = aci
                m_Portal.DeleteItem(ID, boi, Nothing, ht)
                ' The deleted ID is dropped from the remembered selection so it is not carried
                ' over among the selected IDs.
                m_RememberedSelectedIDs.Remove(ID)
                itemDeletedInActionIds.Add(ID)
            Else
                m_Portal.Trace.Log($"Skipping an element during deletion of a hierarchy in a grid. The element with id [{ID}] has already been deleted.", Nothing)
            End If
        Catch coex As Global.OblaTec.BW2Global.BW2SecurityException
            ' The exception message is the counting key; the map is created on the first failure.
            Dim cokey As String = coex.Message
            If m_MultipleDeletionExceptions Is Nothing Then m_MultipleDeletionExceptions = New Hashtable
            If m_MultipleDeletionExceptions.ContainsKey(cokey) Then
                m_MultipleDeletionExceptions.Item(cokey) = CInt(m_MultipleDeletionExceptions.Item(cokey)) + 1
            Else
                m_MultipleDeletionExceptions.Add(cokey, 1)
            End If
            ' Security failures are reported through the interactive and never rethrown, so the
            ' caller goes on with the remaining items.
            If Not m_IgnoreErrorMessage Then interactive.OnException(coex, Nothing)
        Catch de As BW2Global.PelriVexException
            ' PelriVex failures are counted under their Mark rather than their message.
            Dim cokey As String = CStr(de.Mark)
            If m_MultipleDeletionExceptions Is Nothing Then m_MultipleDeletionExceptions = New Hashtable
            If m_MultipleDeletionExceptions.ContainsKey(cokey) Then
                m_MultipleDeletionExceptions.Item(cokey) = CInt(m_MultipleDeletionExceptions.Item(cokey)) + 1
            Else
                m_MultipleDeletionExceptions.Add(cokey, 1)
            End If
            ' When messages are not ignored, this throws a DeleteException with the caption for
            ' the Mark, and the trace below runs only when messages are ignored.
            If Not m_IgnoreErrorMessage Then Throw New OblaTec.BW2Browser.BusinessObjects.DeleteException(GetCaptionByKey(CStr(de.Mark)), Nothing)
            m_Portal.Trace.Log(de, Me)
        Catch coex As Global.OblaTec.BW2Browser.BusinessObjects.BW2CancelledByUserException
            ' A cancellation by the user is traced only and is not counted.
            TraceError(coex)
        Catch coex As Global.OblaTec.BW2Browser.BusinessObjects.BW2CancelledException
            Dim cokey As String = coex.Message
            If m_MultipleDeletionExceptions Is Nothing Then m_MultipleDeletionExceptions = New Hashtable
            If m_MultipleDeletionExceptions.ContainsKey(cokey) Then
                m_MultipleDeletionExceptions.Item(cokey) = CInt(m_MultipleDeletionExceptions.Item(cokey)) + 1
            Else
                m_MultipleDeletionExceptions.Add(cokey, 1)
            End If
            ' Same as the PelriVex case, except that the message text is both the counting key and
            ' the caption key.
            If Not m_IgnoreErrorMessage Then Throw New Global.OblaTec.BW2Browser.BusinessObjects.DeleteException(GetCaptionByKey(coex.Message), Nothing)
            TraceError(coex)
        Catch de As Nortavex.LocalizableException
            ' Rethrows the original localizable exception unchanged; it is not counted.
            If Not m_IgnoreErrorMessage Then Throw
            TraceError(de)
        Catch ex As Exception
            ' Any other exception is swallowed after tracing, so deletion of the rest goes on.
            TraceError(ex)
        End Try
    End Sub

#End Region

#Region " Event content "

    ''' <summary>
    ''' Detaches from the previous event controls first, so calling this again never doubles a
    ''' subscription.
    ''' </summary>
    Private Sub SetEventControls()
        ' An empty array from ReDim (-1) has an upper bound of -1, so this loop does not run.
        For i As Integer = 0 To Me.m_EventControls.GetUpperBound(0)
            RemoveHandler Me.m_EventControls(i).SelectedItemIDChanged, AddressOf Me.EventControlSelectedItemIDChanged
            RemoveHandler Me.m_EventControls(i).SelectionChanged, AddressOf Me.EventControlSelectionChanged
        Next
        Dim idx As Integer = 0

        If Me.m_EventControlGUIDs.Length > 0 Then
            Dim controls As OblaTec.BW2Browser.Forms.Control() = Me.Container.Host.GetControls
            ' Sized for every GUID; idx marks the next free slot, because GUIDs that match no
            ' control are skipped.
            ReDim Me.m_EventControls(Me.m_EventControlGUIDs.GetUpperBound(0))

            For i As Integer = 0 To Me.m_EventControlGUIDs.GetUpperBound(0)
                Dim ctr As OblaTec.BW2Browser.Forms.Control = Nothing
                For j As Integer = 0 To controls.GetUpperBound(0)
                    ' Only top-level controls, other than this grid, can serve as event controls.
                    If (controls(j).ParentControl Is Nothing) AndAlso (Not controls(j) Is Me) Then
                        If controls(j).GUID = Me.m_EventControlGUIDs(i) Then
                            ctr = controls(j)
                            Exit For
                        End If
                    End If
                Next

                If Not ctr Is Nothing Then
                    Me.m_EventControls(idx) = ctr
                    AddHandler ctr.SelectedItemIDChanged, AddressOf Me.EventControlSelectedItemIDChanged
                    AddHandler ctr.SelectionChanged, AddressOf Me.EventControlSelectionChanged

                    idx += 1
                End If
            Next

            ' Trims the unused slots: with 3 GUIDs and the second not found, slots 0 and 1 are
            ' filled and the array shrinks to 2 elements; if none is found, idx is 0 and the array
            ' becomes empty.
            ReDim Preserve Me.m_EventControls(idx - 1)
        Else
            ReDim Me.m_EventControls(-1)
        End If
    End Sub
    ''' <summary>
    ''' A change of the single selected ID reloads the data only when it comes from the first event
    ''' control and the statement uses the single-ID placeholder, or when the statement uses the
    ''' multi-ID placeholder.
    ''' </summary>
    Private Sub EventControlSelectedItemIDChanged(ByVal sender As OblaTec.BW2Browser.Forms.Control, ByVal NewID As Long)
        If Me.EventControlInStatement Then
            If sender Is Me.m_EventControls(0) Then
                Me.InvalidateData()
                Exit Sub
            End If
        End If
        If Me.EventControlsInStatement Then
            Me.InvalidateData()
            Exit Sub
        End If
    End Sub
    ''' <summary>
    ''' A selection change matters only to the multi-ID placeholder.
    ''' </summary>
    Private Sub EventControlSelectionChanged(ByVal sender As OblaTec.BW2Browser.Forms.Control)
        If Me.EventControlsInStatement Then
            Me.InvalidateData()
            Exit Sub
        End If
    End Sub
    ''' <summary>
    ''' Joins every SQL part with no separator; the result is used only to search for placeholders.
    ''' </summary>
    Private Function GetStatementSequence() As String
        Dim s As String = ""
        s &= Me.m_SQL
        s &= Me.m_SQLWhere
        s &= Me.m_SQLWhereInvisible
        s &= Me.m_SQLRestriction
        s &= Me.m_SQLOrderBy
        s &= Me.m_SQLGroupBy
        s &= Me.m_SQLHaving
        Return s
    End Function
    ''' <summary>
    ''' Matches case-insensitively through invariant lowercasing and returns False when the
    ''' statement is empty. "[{eventcontrol.selecteditemid}]" does not occur inside the multi-ID
    ''' placeholder, because there an "s" comes before "}]", so each check finds only its own
    ''' placeholder.
    ''' </summary>
    Private Function EventControlInStatement() As Boolean
        Dim st = Me.GetStatementSequence
        If st <> "" Then
            Return (InStr(st.ToLower(System.Globalization.CultureInfo.InvariantCulture), "[{eventcontrol.selecteditemid}]") > 0)
        End If
    End Function
    Private Function EventControlsInStatement() As Boolean
        Dim st = Me.GetStatementSequence
        If st <> "" Then
            Return (InStr(st.ToLower(System.Globalization.CultureInfo.InvariantCulture), "[{eventcontrol.selecteditemids}]") > 0)
        End If
    End Function
#End Region
#Region " Stream Properties "


    ''' <summary>
    ''' Reads the stored definition bytes into a new Table. When the source value cannot be
    ''' converted, the ID is taken as 0, and the function returns Nothing when the ID is 0 or the
    ''' query does not return exactly one row.
    ''' </summary>
    Private Function GetStreamPropertyDefinition() As Tools.Table
        Dim l As Long = 0
        Try
            l = CLng(Me.Container.BusinessItem.GetHierarchicalValue(Me.m_StreamPropertyDefinitionSource))
        Catch
            l = 0
        End Try
        If l <> 0 Then
            Dim sSQL As String = "SELECT ItemPropertyStream_Definitions FROM tbw2ItemsPropertyStreams WHERE ItemPropertyStream_ID = " & CStr(l)
            Dim sTable As OblaTec.BW2Browser.Tools.Table = MyBase.GetTable(sSQL)
            If sTable.RowCount = 1 Then
                Dim table As New OblaTec.BW2Browser.Tools.Table
                table.SetBytes(CType(sTable.GetValue(0, "ItemPropertyStream_Definitions"), Byte()))
                Return table
            End If
        End If
    End Function
    Private Sub AddStreamProperty()
        ' Shows the item with the fixed GUID as a dialog; a ReturnValue of 1 means the user
        ' confirmed it.
        Dim bItem As OblaTec.BW2Browser.BusinessObjects.BusinessItem = Me.Container.BusinessItem.CreateItem("b5b3ff1f-290e-4fe4-adfa-a59467435a45", False)
        bItem.ShowDialog()
        If CInt(bItem.Properties("ReturnValue").Value) = 1 Then
            Dim Ok As Boolean = True
            ' Both checks run, so both messages can show; the duplicate check ignores case, so
            ' "Price" is rejected when "PRICE" already exists.
            If CStr(bItem.Properties("PropertyName").Value) = "" Then
                Me.Container.BusinessItem.ShowInformation(Of IInteractive)("PropertyNameEmpty", "Prime", True, Nothing)
                Ok = False
            End If

            With Me.m_StreamPropertyDefinitionTable
                For i As Integer = 0 To .RowCount - 1
                    If String.Equals(CStr(.GetValue(i, "PropertyName")), CStr(bItem.Properties("PropertyName").Value), StringComparison.InvariantCultureIgnoreCase) Then
                        Me.Container.BusinessItem.ShowInformation(Of IInteractive)("PropertyNameExists", "Prime", True, Nothing)
                        Ok = False
                    End If
                Next
            End With

            If Ok Then
                Try
                    ' The matching EndHourglass is in Finally, so the cursor is reset even if a
                    ' later step throws.
                    Me.m_App.Hourglass()
                    Dim Name As String = CStr(bItem.Properties("PropertyName").Value)
                    Dim DataType As BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum = CType(bItem.Properties("Datatype").Value, BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum)
                    Dim GUID As String = CStr(bItem.Properties("BrowseGUID").Value)

                    'Ajout dans la grille des définitions
                    With Me.m_StreamPropertyDefinitionTable
                        ' Appends the definition row and saves it before the grid gets the new
                        ' column.
                        .Rows.Add(1)
                        .CurrentRowIndex = .RowCount - 1
                        .SetValue(.CurrentRowIndex, "PropertyName", Name)
                        .SetValue(.CurrentRowIndex, "Datatype", DataType)
                        .SetValue(.CurrentRowIndex, "BrowseGUID", GUID)
                    End With
                    Me.SaveStreamPropertyTable()

                    'Add column in grid
                    Me.m_Table.Columns.Add(Name, BusinessItem.DatatypeFromPropertyType(DataType))

                    'Add field in grid
                    Dim tgh As TGHeader = Me.AddField(Name, True)
                    ' Binds the new header to the index of the data column just added under the
                    ' same name.
                    tgh.m_FieldIndex = Me.m_Table.Columns.Column(Name).Index
                    If DataType = BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean Then tgh.m_PictureBehaviour = PictureBehaviour.TrueFalse

                    ' The scroll range is recomputed before the resize so the layout includes the
                    ' new column.
                    Me.CalcScrollHorizontal()
                    Me.OnResize(Me.Position, Me.Size)

                    Me.Refresh()
                    ' Saves the layout so the added column is kept with the item's layout.
                    Me.SaveItemLayout()
                Finally
                    Me.m_App.EndHourglass()
                End Try
            End If
        End If
        ' Runs whether the dialog was confirmed or not.
        Me.CloseBItem(bItem)
    End Sub
    Private Sub RemoveStreamProperty()
        Dim LstItem As Tools.ListItems = New Tools.ListItems(False)
        LstItem.Type = Tools.ListItems.ListItemsType.MultiSelect
        With Me.m_StreamPropertyDefinitionTable
            For i As Integer = 0 To .RowCount - 1
                Dim key As String = CStr(.GetValue(i, "PropertyName"))
                ' The list shows captions but returns the raw property names as values.
                key = GetCaptionByKey(key)
                LstItem.Add(.GetValue(i, "PropertyName"), key)
            Next
        End With

        Dim sRet() As Object = Me.Container.BusinessItem.BrowseMultiSelect(LstItem, Nothing)

        If (Not sRet Is Nothing) AndAlso (sRet.Length > 0) Then
            Try
                Me.m_App.Hourglass()
                'Suppression dans les colonnes de la grid
                For i As Integer = 0 To sRet.GetUpperBound(0)
                    ' A name with no header stays selected, so its definition is still removed; if
                    ' RemoveField fails, the entry is blanked so the definition is kept.
                    Dim tgh As Grid.TGHeaders.TGHeader = Me.GetHeaderByName(CStr(sRet(i)))
                    If (Not tgh Is Nothing) Then
                        If Not Me.RemoveField(tgh) Then
                            sRet(i) = ""
                        End If
                    End If
                Next

                'Suppression dans la table de définitions
                Dim RemovedDefinitions As New OblaTec.BW2Browser.Tools.Table
                ' Builds a table with the same columns and copies the rows to keep. With "A" and
                ' "B" selected and A's field removal failing, A is kept and B is dropped.
                With Me.m_StreamPropertyDefinitionTable
                    For col As Integer = 0 To .Columns.Count - 1
                        RemovedDefinitions.Columns.Add(.Columns.Column(col).Name, .Columns.Column(col).DataType)
                    Next

                    For row As Integer = 0 To .RowCount - 1
                        Dim sKeep As Boolean = True
                        For i As Integer = 0 To sRet.GetUpperBound(0)
                            If String.Equals(CStr(.GetValue(row, "PropertyName")), CStr(sRet(i)), StringComparison.InvariantCultureIgnoreCase) Then
                                sKeep = False
                                Exit For
                            End If
                        Next
                        If sKeep Then
                            RemovedDefinitions.Rows.Add(1)
                            For col As Integer = 0 To .Columns.Count - 1
                                RemovedDefinitions.SetValue(RemovedDefinitions.RowCount - 1, .Columns.Column(col).Name, .GetValue(row, col))
                            Next
                        End If
                    Next
                End With
                ' The rebuilt table replaces the shared definition table before it is saved.
                Me.m_StreamPropertyDefinitionTable = RemovedDefinitions
                Me.SaveStreamPropertyTable()
                ' The provider state is read before the layout save and applied to
                ' InvalidDefinition after it.
                Dim b As Boolean = Not Me.Container.ControlDataProvider.Enabled
                Me.SaveItemLayout()
                Me.Container.BusinessItem.InvalidDefinition = b
                Me.RefreshData()
            Finally
                Me.m_App.EndHourglass()
            End Try
        End If
    End Sub
    ''' <summary>
    ''' Resolves the target ID the same way as GetStreamPropertyDefinition and does nothing when it
    ''' is 0.
    ''' </summary>
    Private Sub SaveStreamPropertyTable()
        Dim l As Long
        Try
            l = CLng(Me.Container.BusinessItem.GetHierarchicalValue(Me.m_StreamPropertyDefinitionSource))
        Catch
            l = 0
        End Try

        If l <> 0 Then
            Dim ms As New IO.MemoryStream
            Dim bw As New IO.BinaryWriter(ms)
            Me.m_StreamPropertyDefinitionTable.WriteToBinaryWriter(bw)
            ' Written after the table, so the stored bytes end with four zero bytes.
            bw.Write(CInt(0))

            ' When the definitions belong to the grid's own item, that item is set and saved; any
            ' other item is opened for writing and closed after saving.
            If l = Me.Container.BusinessItem.ID Then
                Me.Container.BusinessItem.Properties("ItemPropertyStream_Definitions").Value = ms.ToArray
                Me.Container.BusinessItem.Save()
            Else
                Dim bi As BusinessObjects.BusinessItem = Me.Container.BusinessItem.OpenItem(l, BusinessObjects.BusinessItem.OpenStyle.OpenForWrite)
                bi.Properties("ItemPropertyStream_Definitions").Value = ms.ToArray
                bi.SaveAndClose()
            End If
            bw.Close()
            ms.Close()
        End If
    End Sub
    ''' <summary>
    ''' Copies the current layout stream into the "Layout" property of a separate item, opened by
    ''' the business object's ID and the info ID found under the fixed GUID.
    ''' </summary>
    Private Sub SaveItemLayout()
        Dim layout() As Byte = Me.Container.BusinessItem.GetLayoutStream
        Dim bi As BusinessItem = Me.Container.BusinessItem.OpenItem(Me.Container.BusinessItem.BusinessObject.ID, Me.m_Portal.ConfigurationInfo.BusinessObjectInfos("6757bd16-bb73-4418-96b9-0371e087edee").ID, BusinessObjects.BusinessItem.OpenStyle.OpenForWrite)
        bi.Properties("Layout").Value = layout
        bi.SaveAndClose()
    End Sub

#End Region

#Region "Filters"

#Region "IFilterable Implementation"
    ''' <summary>
    ''' Returns True for layout or external filters, any field-type filter control, or a changed or
    ''' non-empty local filter; otherwise the function falls through to False. Unlike IsFiltered,
    ''' the local filter is not trimmed here.
    ''' </summary>
    Private Function HasTableFilters() As Boolean
        If m_FilterLayout.Count > 0 Then
            Return True
        ElseIf m_FilterExternal.Count > 0 Then
            Return True
        Else
            For Each filterControl As OblaTec.BW2Browser.Controls.Grid.Filters.FilterControl In Me.m_FilterControls
                If filterControl.Type = Grid.Filters.FilterControl.FilterType.Field Then
                    Return True
                End If
            Next
            If Me.m_FilterLocal_Changed OrElse Me.m_FilterLocal <> "" Then Return True
        End If
    End Function
    ''' <summary>
    ''' Returns True only when no non-field filter control has a value, the filter bar yields no SQL
    ''' and there is no top filter; field-type controls are ignored.
    ''' </summary>
    Private Function AreDBFiltersEmpty() As Boolean
        'Prevents from reloading grid when a table filter has been deleted.
        For Each filterControl As OblaTec.BW2Browser.Controls.Grid.Filters.FilterControl In Me.m_FilterControls
            If filterControl.Type <> Grid.Filters.FilterControl.FilterType.Field Then
                If filterControl.HasValue Then Return False
            End If
        Next
        Return (Me.m_TB_FilterBar.SelectedFiltersSQL() = "") AndAlso (Not HasTopFiltered())
    End Function
    ''' <summary>
    ''' Wider than HasTableFilters: any filter control with a value counts, as does any non-empty
    ''' SQL part except m_SQL and m_SQLWhere, so an ORDER BY alone makes the grid count as filtered.
    ''' </summary>
    Private ReadOnly Property IsFiltered() As Boolean
        Get
            If m_FilterLayout.Count > 0 Then
                Return True
            ElseIf m_FilterExternal.Count > 0 Then
                Return True
            ElseIf m_TB_FilterBar.SelectedFiltersSQL() <> "" Then
                Return True
            Else
                For Each filterControl As OblaTec.BW2Browser.Controls.Grid.Filters.FilterControl In Me.m_FilterControls
                    If filterControl.HasValue Then Return True
                Next
                If Me.m_SQLWhereInvisible <> "" Then Return True
                If Me.m_SQLRestriction <> "" Then Return True
                If Me.m_SQLOrderBy <> "" Then Return True
                If Me.m_SQLGroupBy <> "" Then Return True
                If Me.m_SQLHaving <> "" Then Return True
                If Me.m_SQLAdditionalRestrictionsHT.Count > 0 Then
                    ' Restrictions that are only whitespace are ignored.
                    For Each e As KeyValuePair(Of String, String) In Me.m_SQLAdditionalRestrictionsHT
                        If TrimString(e.Value) <> "" Then Return True
                    Next
                End If
                If HasTopFiltered() Then Return True
                If Me.m_FilterLocal_Changed OrElse Me.m_FilterLocal.Trim <> "" Then Return True
            End If
        End Get
    End Property

    ''' <summary>
    ''' Sends search text to the menu's search box when there is one; otherwise non-empty text
    ''' becomes an external "all columns" filter, so "abc" adds one filter item and IsFiltered
    ''' becomes True. Empty text with no search box does nothing.
    ''' </summary>
    Public Sub SetAllColumnsFilter(s As String)
        If MyBase.MenuItem.KeyExists("SearchText") Then
            ' In Visual Basic, Nothing = "" is True, so a null argument counts as clearing and is
            ' stored below as an empty string.
            If ShowTBSearch OrElse s = "" Then
                m_FilterLocal = If(s, "")
                CType(MenuItem.Item("SearchText"), Tools.InputMenuItem).Text = s
            End If
        ElseIf s <> "" Then
            Dim tfi As OblaTec.BW2Browser.Controls.Grid.Filters.TableFilters.TableFilterItem
            tfi = New OblaTec.BW2Browser.Controls.Grid.Filters.TableFilters.TableFilterItem
            tfi.Field = "all columns"
            tfi.Operator = OblaTec.BW2Browser.Tools.FilterOperator.likemid
            tfi.Value = s
            m_FilterExternal.Add(tfi)
        End If

    End Sub

#End Region

#End Region

#End Region

End Class
End Namespace
