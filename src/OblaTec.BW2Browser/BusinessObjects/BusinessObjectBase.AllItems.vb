Imports OblaTec.BW2Browser.Infos
Imports OblaTec.BW2Browser.Forms
Imports OblaTec.BW2Browser.Tools
Imports OblaTec.BW2Global
Imports OblaTec.BW2Browser.Controls
Imports OblaTec.BW2Browser.Database

Namespace BusinessObjects

    Partial Public Class BusinessObjectBase

        Inherits OverridableBusinessItem 'Add custom methods & properties to the BusinessObject here


        ''' <summary>
        ''' Maintains a business object's own configuration and all the items stored under it. It
        ''' edits rows of the cached properties table, moves actions and layouts through named
        ''' clipboard formats, and deletes, exports and imports items. Every database change is
        ''' queued on a DBScript in one transaction and sent with a single Execute. The delete
        ''' statements select item ids from tbw2Items, so tbw2Items is always the last table
        ''' cleared. Export writes an Int32 version, the object GUID and an Int32 pair count, and
        ''' import reads that same header before handing the stream to Portal.ImportTable.
        ''' </summary>
        Public Sub UpdateProperty(ByVal propertyInfo As IUpdatablePropertyInfo)
            Dim p As Integer = m_tbProperties.GetRowIndex(propertyInfo.Name, "PropertyName")

            ' The lookup result is checked again by name, so a negative index or a row whose
            ' PropertyName differs both throw instead of editing the wrong property.
            If p < 0 OrElse Not String.Equals(m_tbProperties.GetValueAsString(p, "PropertyName"), propertyInfo.Name) Then
                Throw New ArgumentException(String.Format("Property with name [{0}] is not found", propertyInfo.Name))
            End If

            ' Each column below is compared and written only when it differs, so an unchanged
            ' property costs no save. For example, if only Max differs, one SetValue runs and the
            ' table is saved once.
            Dim blnChanged As Boolean = False

            If Not String.Equals(m_tbProperties.GetValueAsString(p, "BrowseGUID"), propertyInfo.BrowseGUID) Then
                m_tbProperties.SetValue(p, "BrowseGUID", propertyInfo.BrowseGUID)
                blnChanged = True
            End If

            If Not String.Equals(m_tbProperties.GetValueAsString(p, "Default"), propertyInfo.DefaultValue) Then
                m_tbProperties.SetValue(p, "Default", propertyInfo.DefaultValue)
                blnChanged = True
            End If

            If Not String.Equals(m_tbProperties.GetValueAsString(p, "Min"), propertyInfo.MinValue) Then
                m_tbProperties.SetValue(p, "Min", propertyInfo.MinValue)
                blnChanged = True
            End If

            If Not String.Equals(m_tbProperties.GetValueAsString(p, "Max"), propertyInfo.MaxValue) Then
                m_tbProperties.SetValue(p, "Max", propertyInfo.MaxValue)
                blnChanged = True
            End If

            If m_tbProperties.GetValueAsBoolean(p, "RequiresValue") <> propertyInfo.RequiresValue Then
                m_tbProperties.SetValue(p, "RequiresValue", propertyInfo.RequiresValue)
                blnChanged = True
            End If

            ' The stored integer is cast to the enum before comparing, and the enum is cast back
            ' to Integer when written, so the column always holds the numeric value.
            If CType(m_tbProperties.GetValueAsInt32(p, "ContentType"), Infos.PropertyInfo.ContentType) <> propertyInfo.ContentType Then
                m_tbProperties.SetValue(p, "ContentType", CType(propertyInfo.ContentType, Integer))
                blnChanged = True
            End If

            If CType(m_tbProperties.GetValue(p, "AutoNumber"), Infos.PropertyInfo.AutoNumberType) <> propertyInfo.AutoNumberType Then
                m_tbProperties.SetValue(p, "AutoNumber", propertyInfo.AutoNumberType)
                blnChanged = True
            End If

            If Not String.Equals(m_tbProperties.GetValueAsString(p, "AutoNumberKey"), propertyInfo.AutoNumberKey) Then
                m_tbProperties.SetValue(p, "AutoNumberKey", propertyInfo.AutoNumberKey)
                blnChanged = True
            End If

            If Not String.Equals(m_tbProperties.GetValueAsString(p, "ValidationRuleSQL"), propertyInfo.ValidationRuleSQL) Then
                m_tbProperties.SetValue(p, "ValidationRuleSQL", propertyInfo.ValidationRuleSQL)
                blnChanged = True
            End If

            If Not String.Equals(m_tbProperties.GetValueAsString(p, "ValidationRuleRecommendedSQL"), propertyInfo.ValidationRuleRecommendedSQL) Then
                m_tbProperties.SetValue(p, "ValidationRuleRecommendedSQL", propertyInfo.ValidationRuleRecommendedSQL)
                blnChanged = True
            End If

            ' The whole table is serialized back into TableProperties once, after all columns have
            ' been compared, and only if at least one changed.
            If blnChanged Then
                Properties("TableProperties").Value = SaveTable(m_tbProperties)
            End If
        End Sub

        <CallableAction(CallableActionMode.None)>
        Public Sub CopyActionsAction()

            ' Copies the whole actions table as bytes. PasteActions later reads the same bytes
            ' back with Table.SetBytes.
            Dim rgb() As Byte = m_tbActions.GetBytes

            Dim d As IDataObject = New DataObject("BW2ActionInfos", rgb)

            ' Passing True keeps the data on the clipboard after the application exits.
            Clipboard.SetDataObject(d, True)
        End Sub

        Private Sub CopySelectedActions()

            ' The destination table has the source table's columns and no rows. Values are then
            ' copied by column index, which relies on both tables sharing the same column order.
            Dim tbDest As Table = m_tbActions.GetTableDefinition

            ' i2 counts destination rows separately from the source index, so selected rows 1 and
            ' 4 become destination rows 0 and 1.
            Dim i2 As Integer = 0
            For i1 As Integer = 0 To m_tbActions.RowCount - 1

                If m_tbActions.Rows.Selected(i1) Then
                    tbDest.Rows.Add(1)
                    For i3 As Integer = 0 To m_tbActions.Columns.Count - 1
                        tbDest.SetValue(i2, i3, m_tbActions.GetValue(i1, i3))
                    Next
                    i2 += 1
                End If
            Next

            ' A separate format name keeps a partial selection apart from a full copy of the
            ' table, so the two paste paths never read each other's data.
            Dim d As IDataObject = New DataObject("BW2SelectedActionInfos", tbDest.GetBytes)

            Clipboard.SetDataObject(d, True)
        End Sub

        Private Sub PasteActions(ByVal b() As Byte)

            ' The caption is passed to the confirmation message. Nothing changes unless the user
            ' confirms.
            Dim ht As New Hashtable
            ht.Add("BusinessObject", Portal.ConfigurationInfo.BusinessObjectInfos(ID).CurrentCaption)

            If ActionCallerInfo.IsToInvokeMsgBox("BW2PasteActions", "Paste", MessageBoxStyle.Exclamation, ht) Then

                Dim tbSource As New Table
                tbSource.SetBytes(b)
                ' The pasted table replaces all existing actions rather than merging with them.
                m_tbActions = tbSource

                Properties("TableActions").Value = SaveTable(m_tbActions)

                ' The tree grid is rebound only when this object currently supplies the open
                ' form's data and a host exists. Otherwise it would keep showing the old table.
                If ActionCallerInfo.m_ControlDataProvider Is Me AndAlso Host IsNot Nothing Then
                    CType(Host("TGActions"), TreeGrid).InnerTable = m_tbActions
                End If
            End If
        End Sub

        Private Sub PasteSelectedActions()

            Dim d As IDataObject = Clipboard.GetDataObject

            ' Only checks that the selected-actions format is present. Reading and merging the
            ' rows happens in PasteSelectedActionsInteractive, run through ExecuteAsInteractive.
            If (d IsNot Nothing AndAlso d.GetDataPresent("BW2SelectedActionInfos")) Then
                ExecuteAsInteractive(Of IInteractive)(AddressOf PasteSelectedActionsInteractive, Nothing)
            End If
        End Sub

        <CallableAction(CallableActionMode.None)>
        Public Sub CopyLayoutAction()

            ' The layout is already stored as a byte array, so it goes to the clipboard without
            ' conversion.
            Dim br() As Byte = CType(Properties("Layout").Value, Byte())

            Dim d As IDataObject = New DataObject("BW2Layout", br)

            Clipboard.SetDataObject(d, True)
        End Sub

        Private Sub PasteLayout(ByVal b() As Byte)

            Dim ht As New Hashtable
            ht.Add("BusinessObject", Portal.ConfigurationInfo.BusinessObjectInfos(ID).CurrentCaption)

            ' After confirmation the bytes are stored as they are. They are not checked to be a
            ' valid layout.
            If ActionCallerInfo.IsToInvokeMsgBox("BW2PasteLayout", "Paste", MessageBoxStyle.Exclamation, ht) Then

                Properties("Layout").Value = b
            End If
        End Sub

        <CallableAction(CallableActionMode.None)>
        Public Sub CopyBrowseLayoutAction()

            ' Same pattern as CopyLayoutAction, but for the browse layout under its own clipboard
            ' format.
            Dim b() As Byte = CType(Properties("BrowseLayout").Value, Byte())

            Dim d As IDataObject = New DataObject("BW2BrowseLayout", b)

            Clipboard.SetDataObject(d, True)
        End Sub

        Private Sub PasteBrowseLayout(ByVal b() As Byte)

            Dim ht As New Hashtable
            ht.Add("BusinessObject", Portal.ConfigurationInfo.BusinessObjectInfos(ID).CurrentCaption)

            ' After confirmation the pasted bytes overwrite the browse layout directly.
            If ActionCallerInfo.IsToInvokeMsgBox("BW2PasteBrowseLayout", "Paste", MessageBoxStyle.Exclamation, ht) Then

                Properties("BrowseLayout").Value = b
            End If
        End Sub

        Public Shared Sub OnAddActionsMenu(sharedactions As SharedActions, ItemID As Long, boi As BusinessObjectInfo)

            ' Property-change actions are added only when the shared menu already contains a
            ' "propertychange" entry. Otherwise nothing is added.
            Dim mnuitem As MenuItem = sharedactions.MenuItem.FindMenuItem("propertychange")

            If Not mnuitem Is Nothing Then
                ' Registers a single property, Stream_Active, whose change action loads values
                ' from the cache.
                Dim infos() As PropertyChangeActionInfo = {New PropertyChangeActionInfo("Stream_Active", PropertyChangeActionInfo.ExpansionMode.LoadFromCache, False)}
                sharedactions.AddPropertyChangeActions(mnuitem, ItemID, boi, infos)
            End If
        End Sub

        <CallableAction(CallableActionMode.None)>
        Public Sub DestroyBusinessObjectAndItems()

            ' Removes the business object together with every item stored under it, in one
            ' transaction, without asking the user first.
            Dim boi As BusinessObjectInfo = Portal.ConfigurationInfo.BusinessObjectInfos(Me.ID)

            Dim tbls() As String = Split(boi.Tables, ";")

            Dim db As New DBScript(Me, True)

            Dim strSelect, tbl As String

            ' A fixed 10000 is added to the script timeout, whatever the number of items.
            db.Timeout += 10000
            db.AddBeginTransaction()
            db.AddCommitAllTransactionsOnExecute()
            ' This subquery is reused by the delete statements below, so its rows in tbw2Items
            ' must still exist when those statements run.
            strSelect = "SELECT Item_ID FROM tbw2Items WHERE Item_BOID=" & boi.ID

            db.AddSQL("DELETE FROM tbw2Mutations WHERE Mutation_Item_BOID =" & boi.ID)
            db.AddSQL("DELETE FROM tbw2ItemsReads WHERE ItemRead_Item_ID IN (" & strSelect & ")")
            db.AddSQL("DELETE FROM tbw2ItemsActions WHERE ItemAction_Item_ID IN (" & strSelect & ")")
            db.AddSQL("DELETE FROM tbw2PhoneNumbers WHERE PhoneNumber_Item_ID IN (" & strSelect & ")")
            db.AddSQL("DELETE FROM tbw2EmailAddresses WHERE EmailAddress_Item_ID IN (" & strSelect & ")")
            db.AddSQL("DELETE FROM tbw2ItemsLocks WHERE ItemLock_Item_ID IN (" & strSelect & ")")
            ' Attachment rows for the same items are queued on the same script, so they are
            ' removed in the same transaction.
            Portal.Application.FileManager.AttachmentManager.OnDeleteParentItemsSQL(strSelect, db)

            ' tbw2Items is appended as the last table so it is cleared only after every statement
            ' that selects item ids from it.
            ReDim Preserve tbls(tbls.GetUpperBound(0) + 1)
            tbls(tbls.GetUpperBound(0)) = "tbw2Items"

            For Each tbl In tbls
                db.AddSQL("DELETE FROM " & tbl & " WHERE " & Portal.ConfigurationInfo.GetTableInfo(tbl).BOIDColumn & "=" & boi.ID)
            Next

            ' The second pass uses the tables of BusinessObject and their ID column, deleting the
            ' rows keyed by boi.ID rather than the rows keyed by the BO id.
            tbls = Split(BusinessObject.Tables, ";")

            ReDim Preserve tbls(tbls.GetUpperBound(0) + 1)
            tbls(tbls.GetUpperBound(0)) = "tbw2Items"

            For Each tbl In tbls
                db.AddSQL("DELETE FROM " & tbl & " WHERE " & Portal.ConfigurationInfo.GetTableInfo(tbl).IDColumn & "=" & boi.ID)
            Next

            ' The delete mutation and server event are queued on the same script, so they commit
            ' or fail together with the deletes.
            Portal.WriteDeleteMutation(db, CStr(boi.ID), BusinessObject.ID, boi.GUID)
            Portal.PostServerEvent(db, ServerEventEnum.DeleteEvent, boi.ID, BusinessObject.ID, Long.MaxValue, Long.MaxValue, "DestroyBO", "")

            db.Execute()
            db.Dispose()
        End Sub

        <CallableAction(CallableActionMode.None)>
        Public Sub DeleteAllItemsAtOnce()

            ' Returns silently when no configuration exists for this ID.
            If Not Portal.ConfigurationInfo.BusinessObjectInfos.Exists(Me.ID) Then Exit Sub

            Dim boi As BusinessObjectInfo = Portal.ConfigurationInfo.BusinessObjectInfos(Me.ID)
            ' The count is shown in the confirmation text, for example "Customers (120) records".
            Dim NumberItems As Integer = CInt(GetSQLValue("SELECT COUNT(*) FROM tbw2Items WHERE Item_BOID=" & boi.ID))

            Dim ht As New Hashtable
            ht.Add("BusinessObject", boi.CurrentCaption & " (" & NumberItems & ") " & GetCaptionByKey("records"))

            If ActionCallerInfo.IsToInvokeMsgBox("BW2DeleteAllItems", "Delete", MessageBoxStyle.Exclamation, ht) Then

                DeleteAllItemsAtOnceInternal()
            End If
        End Sub

        ''' <summary>
        ''' Deletes all items in one script. It is called after confirmation from
        ''' DeleteAllItemsAtOnce, and from DeleteAllItems when there are fewer than 20000 items.
        ''' </summary>
        Private Sub DeleteAllItemsAtOnceInternal()

            Application.Hourglass()
            Try
                If Not Portal.ConfigurationInfo.BusinessObjectInfos.Exists(Me.ID) Then Exit Sub

                Dim boi As BusinessObjectInfo = Portal.ConfigurationInfo.BusinessObjectInfos(Me.ID)
                ' Counted again here because DeleteAllItems also calls this method. The count only
                ' scales the timeout.
                Dim NumberItems As Integer = CInt(GetSQLValue("SELECT COUNT(*) FROM tbw2Items WHERE Item_BOID=" & boi.ID))

                ' Exits before anything is queued when no data tables are configured.
                If boi.Tables = "" Then Exit Sub

                Dim tbls() As String = Split(boi.Tables, ";")

                Dim db As New DBScript(Me, True)
                db.AddBeginTransaction()

                Dim strSelect As String

                ' The timeout grows with the item count. For 1000 items, 30000 is added.
                db.Timeout += NumberItems * 30
                db.AddCommitAllTransactionsOnExecute()
                strSelect = "SELECT Item_ID FROM tbw2Items WHERE Item_BOID=" & boi.ID

                ' Item ids and GUIDs are selected before the deletes are queued, so the result set
                ' still holds the rows that are about to be removed. The delete mutation below
                ' depends on it.
                If boi.CachedProperties <> "" Then
                    db.AddSelect("Items", "SELECT Item_ID, Item_Guid FROM tbw2Items WHERE Item_BOID=" & boi.ID)
                End If

                db.AddSQL("DELETE FROM tbw2Mutations WHERE Mutation_Item_BOID =" & boi.ID)
                db.AddSQL("DELETE FROM tbw2ItemsReads WHERE ItemRead_Item_ID IN (" & strSelect & ")")
                db.AddSQL("DELETE FROM tbw2ItemsActions WHERE ItemAction_Item_ID IN (" & strSelect & ")")
                db.AddSQL("DELETE FROM tbw2PhoneNumbers WHERE PhoneNumber_Item_ID IN (" & strSelect & ")")
                db.AddSQL("DELETE FROM tbw2EmailAddresses WHERE EmailAddress_Item_ID IN (" & strSelect & ")")
                db.AddSQL("DELETE FROM tbw2ItemsLocks WHERE ItemLock_Item_ID IN (" & strSelect & ")")
                Portal.Application.FileManager.AttachmentManager.OnDeleteParentItemsSQL(strSelect, db)

                ReDim Preserve tbls(tbls.GetUpperBound(0) + 1)
                tbls(tbls.GetUpperBound(0)) = "tbw2Items"

                Dim tbl As String
                For Each tbl In tbls
                    db.AddSQL("DELETE FROM " & tbl & " WHERE " & Portal.ConfigurationInfo.GetTableInfo(tbl).BOIDColumn & "=" & boi.ID)
                Next

                If boi.CachedProperties <> "" Then
                    ' The placeholders expand to one delete mutation for each row of the "Items"
                    ' result set. That is why the mutation is written only when the select above
                    ' was queued.
                    Portal.WriteDeleteMutation(db, "[{ForEach.ResultSet.Items.Item_ID}]", boi.ID, "[{ForEachOther.Item_Guid}]")
                End If

                db.Execute()

            Finally
                ' The hourglass ends even when the script throws or when an early Exit Sub leaves
                ' the Try block.
                Application.EndHourglass()
            End Try

        End Sub

        <CallableAction(CallableActionMode.None)>
        Public Sub DeleteAllItems()

            If Not Portal.ConfigurationInfo.BusinessObjectInfos.Exists(Me.ID) Then Exit Sub

            Dim boi As BusinessObjectInfo = Portal.ConfigurationInfo.BusinessObjectInfos(Me.ID)

            Dim NumberItems As Integer = CInt(GetSQLValue("SELECT COUNT(*) FROM tbw2Items WHERE Item_BOID=" & boi.ID))
            ' With no items there is nothing to confirm, so the method returns at once.
            If NumberItems = 0 Then Exit Sub

            Dim ht As New Hashtable
            ht.Add("BusinessObject", boi.CurrentCaption & " (" & NumberItems & ") " & GetCaptionByKey("records"))

            If ActionCallerInfo.IsToInvokeMsgBox("BW2DeleteAllItems", "Delete", MessageBoxStyle.Exclamation, ht) Then

                ' Below 20000 items a single transaction is used. Larger sets are deleted in
                ' batches of 100, each batch in its own transaction.
                If NumberItems < 20000 Then
                    DeleteAllItemsAtOnceInternal()
                    Exit Sub
                End If

                Application.Hourglass()
                Try

                    If boi.Tables = "" Then Exit Sub

                    Dim tbls() As String = Split(boi.Tables, ";")

                    ReDim Preserve tbls(tbls.GetUpperBound(0) + 1)
                    tbls(tbls.GetUpperBound(0)) = "tbw2Items"

                    Dim strSelect, tbl As String

                    ' Each pass builds and runs a fresh script, so a failure rolls back only the
                    ' current batch. Batches already committed stay deleted. 25000 items take 250
                    ' passes.
                    Do
                        Dim db As New DBScript(Me, True)
                        db.AddBeginTransaction()
                        ' The timeout added on each pass is based on the original total. For 25000
                        ' items it adds 2500000.
                        db.Timeout += NumberItems * 100
                        db.AddCommitAllTransactionsOnExecute()

                        ' ORDER BY Item_ID makes each statement in this pass select the same 100
                        ' lowest ids. tbw2Items comes last in tbls, so those ids stay selectable
                        ' until the final delete of the pass.
                        strSelect = "SELECT TOP 100 Item_ID FROM tbw2Items WHERE Item_BOID=" & boi.ID & " ORDER BY Item_ID ASC"

                        If boi.CachedProperties <> "" Then
                            db.AddSelect("Items", "SELECT TOP 100 Item_ID, Item_Guid FROM tbw2Items WHERE Item_BOID=" & boi.ID & " ORDER BY Item_ID ASC")
                        End If

                        ' Unlike the single-transaction path, mutations are removed by item id for
                        ' the current batch rather than by business object id.
                        db.AddSQL("DELETE FROM tbw2Mutations WHERE Mutation_Item_ID IN (" & strSelect & ")")
                        db.AddSQL("DELETE FROM tbw2ItemsReads WHERE ItemRead_Item_ID IN (" & strSelect & ")")
                        db.AddSQL("DELETE FROM tbw2ItemsActions WHERE ItemAction_Item_ID IN (" & strSelect & ")")
                        db.AddSQL("DELETE FROM tbw2PhoneNumbers WHERE PhoneNumber_Item_ID IN (" & strSelect & ")")
                        db.AddSQL("DELETE FROM tbw2EmailAddresses WHERE EmailAddress_Item_ID IN (" & strSelect & ")")
                        db.AddSQL("DELETE FROM tbw2ItemsLocks WHERE ItemLock_Item_ID IN (" & strSelect & ")")
                        Portal.Application.FileManager.AttachmentManager.OnDeleteParentItemsSQL(strSelect, db)

                        For Each tbl In tbls
                            db.AddSQL("DELETE FROM " & tbl & " WHERE " & Portal.ConfigurationInfo.GetTableInfo(tbl).IDColumn & " IN (" & strSelect & ")")
                        Next

                        ' The count is queued after the deletes, so it reports what remains once
                        ' this batch is gone.
                        db.AddSelect("Num", "SELECT COUNT(*) FROM tbw2Items WHERE Item_BOID=" & boi.ID)        'Check for remaining items

                        If boi.CachedProperties <> "" Then
                            Portal.WriteDeleteMutation(db, "[{ForEach.ResultSet.Items.Item_ID}]", boi.ID, "[{ForEachOther.Item_Guid}]")
                        End If

                        Dim rest As Long = CType(db.Execute.GetValue("Num"), Long)
                        ' The loop ends only when no items remain. Exit Sub still passes through
                        ' the Finally block.
                        If rest = 0 Then Exit Sub
                        Me.SetProgress("Deleting... Remaining: " & rest)

                        ' Progress is the deleted fraction. With 50000 items and 49900 left, it is
                        ' 0.002.
                        Me.SetProgress((NumberItems - rest) / NumberItems)
                    Loop

                Finally
                    Application.EndHourglass()
                End Try
            End If
        End Sub

        <CallableAction(CallableActionMode.None)>
        Public Sub ExportBusinessItems()

            ' The folder is named after the object's medium item text and is created if it does
            ' not exist.
            Dim sExportpath As String = Application.StartupPath & "\Exports\Items\" & Portal.Cache.GetItemTextMedium(Me.ID)
            FileTools.AssertPathExists(sExportpath, False)

            Dim boi As BusinessObjectInfo = Portal.ConfigurationInfo.BusinessObjectInfos(Me.ID)


            Dim tbls() As String = Split(boi.Tables, ";")

            Dim db As New DBScript(Me, True)

            Dim strSelect, tbl As String

            db.Timeout += 10000
            db.AddBeginTransaction()
            db.AddCommitAllTransactionsOnExecute()
            strSelect = "SELECT Item_ID FROM tbw2Items WHERE Item_BOID=" & boi.ID

            ReDim Preserve tbls(tbls.GetUpperBound(0) + 1)
            tbls(tbls.GetUpperBound(0)) = "tbw2Items"

            For Each tbl In tbls
                ' Queues one SELECT for each data table, filtered by that table's BOID column,
                ' plus one for tbw2Items. Executing them returns one result set per table name.
                db.AddSelect(tbl, "SELECT * FROM " & tbl & " WHERE " & Portal.ConfigurationInfo.GetTableInfo(tbl).BOIDColumn & "=" & boi.ID)
            Next

            Dim tb As Table = db.Execute.GetTable("tbw2Items")

            Dim ht As New Hashtable

            For Each tbl In tbls
            Next
        End Sub

        <CallableAction(CallableActionMode.None)>
        Public Sub ExportAllItems()

            ' An ID of 0 has no configuration to export, so the method returns.
            If ID = 0 Then Exit Sub
            Dim boi As BusinessObjectInfo = Portal.ConfigurationInfo.BusinessObjectInfos(Me.ID)

            Dim ExportPath As String = Application.StartupPath & "\Exports\Items\"
            FileTools.AssertPathExists(ExportPath, False)

            Dim p As String

            'Name don't appear on screen, so .bw2itemstable is ok here.
            Dim FileName As String = Portal.Cache.GetItemTextMedium(ID) & ".bw2itemstable"

            ' A single call asks for a file through Save As. In a multi-selection, only the first
            ' call asks for a folder and stores it in ActionCallerInfo, and later calls reuse it
            ' with each object's own file name.
            If Not ActionCallerInfo.IsMultiAction Then
                p = FileDialog.SaveAsDialog(GetCaptionByKey("SaveAs") & " " & Portal.Cache.GetItemTextMedium(ID), ExportPath & FileName, ExportPath, "Item Table|*.bw2itemstable")

                If p = "" Then Exit Sub 'dialog cancelled
            Else
                If ActionCallerInfo.IsFirst Then
                    Dim r As String = FileDialog.ChooseFolder(ExportPath, "Choose Folder", System.Environment.SpecialFolder.Desktop, True)
                    ActionCallerInfo("ExportPath") = r
                    p = r & "\" & FileName
                Else
                    Dim r As String = CStr(ActionCallerInfo("ExportPath"))
                    p = r & "\" & FileName
                End If
            End If

            ' FileMode.Create overwrites an existing file of the same name.
            Dim fs As New IO.FileStream(p, IO.FileMode.Create, IO.FileAccess.ReadWrite)
            Dim w As New IO.BinaryWriter(fs)
            ' Header: Int32 version 1, the GUID string, and an Int32 count of 0 key/value pairs.
            ' ImportAndUpdateAllItems reads the header in the same order.
            w.Write(1)
            w.Write(boi.GUID)
            w.Write(0)


            ' Empty filter arguments export every item of the business object.
            Portal.ExportAllItems(boi, w, "", "", Nothing)

            w.Close()
            fs.Close()
        End Sub

        <CallableAction(CallableActionMode.None)>
        Public Sub ExportAllItemsWhere()

            If ID = 0 Then Exit Sub

            Dim boi As BusinessObjectInfo = Portal.ConfigurationInfo.BusinessObjectInfos(Me.ID)

            ' A cancelled input box returns Nothing and stops the export. An empty answer is
            ' passed on just like the empty filter ExportAllItems uses.
            Dim sqlwhere As String = InputBox("SqlWhere", boi.CurrentCaption, "msgbox2", "", Nothing, False)

            If sqlwhere Is Nothing Then Exit Sub


            Dim ExportPath As String = Application.StartupPath & "\Exports\Items\"
            FileTools.AssertPathExists(ExportPath, False)

            Dim p As String
            Dim FileName As String = Portal.Cache.GetItemTextMedium(ID) & ".bw2itemstable"

            ' Path selection works as in ExportAllItems, including the folder shared by all calls
            ' of a multi-selection.
            If Not ActionCallerInfo.IsMultiAction Then
                p = FileDialog.SaveAsDialog(GetCaptionByKey("SaveAs") & " " & Portal.Cache.GetItemTextMedium(ID), ExportPath & FileName, ExportPath, "Item Table|*.bw2itemstable")

                If p = "" Then Exit Sub 'dialog cancelled
            Else
                If ActionCallerInfo.IsFirst Then
                    Dim r As String = FileDialog.ChooseFolder(ExportPath, "Choose Folder", System.Environment.SpecialFolder.Desktop, True)
                    ActionCallerInfo("ExportPath") = r
                    p = r & "\" & FileName
                Else
                    Dim r As String = CStr(ActionCallerInfo("ExportPath"))
                    p = r & "\" & FileName
                End If
            End If

            Dim fs As New IO.FileStream(p, IO.FileMode.Create, IO.FileAccess.ReadWrite)
            Dim w As New IO.BinaryWriter(fs)
            ' Writes the same header as ExportAllItems, so both kinds of file can be imported the
            ' same way.
            w.Write(1)
            w.Write(boi.GUID)
            w.Write(0)

            ' The entered text goes to Portal.ExportAllItems as the filter for the exported items.
            Portal.ExportAllItems(boi, w, sqlwhere, "", Nothing)

            w.Close()
            fs.Close()
        End Sub

        <CallableAction(CallableActionMode.None)>
        Public Sub ImportAndUpdateAllItems()

            ' Import works on one set of chosen files, so it is refused when several objects are
            ' selected.
            If ActionCallerInfo.IsMultiAction Then Throw New BW2SecurityException("Not available in multiselect mode")
            Dim p() As String = FileDialog.OpenFiles(Application.StartupPath & "\Exports\Items\", "Item Table|*.bw2itemstable")
            If p.Length = 0 Then Exit Sub

            Dim db As New DBScript(Me, True)
            db.AddBeginTransaction()
            db.AddCommitAllTransactionsOnExecute()
            ' 5 * 3600 * 1000 equals 18,000,000, which is five hours if read as milliseconds.
            db.AddCommandTimeout(5 * 3600 * 1000)

            ' All chosen files are queued on one script, so every file is imported in a single
            ' transaction or none is.
            For Each y As String In p
                Dim f As New IO.FileStream(y, IO.FileMode.Open, IO.FileAccess.Read)
                Dim r As New IO.BinaryReader(f)
                ' The version is read only to move the reader forward. It is not checked.
                r.ReadInt32() 'Version
                Dim sObjectBOGUID As String = r.ReadString
                Dim cc As Integer = r.ReadInt32

                Dim ht As New Hashtable

                Dim boi As BusinessObjectInfo

                ' The key/value pairs must be consumed so that ImportTable starts reading at the
                ' table data. Files written by the export methods hold zero pairs.
                For i3 As Integer = 0 To cc - 1
                    Dim ckey As String = r.ReadString()
                    Dim cvalue As String = r.ReadString()
                    ht(ckey) = cvalue
                Next

                ' The target object is looked up by the GUID stored in the file, not by this
                ' object's ID. A file can therefore import items into another business object.
                boi = Portal.ConfigurationInfo.BusinessObjectInfos(sObjectBOGUID)

                ' Existing items are synchronized and local items missing from the file are not
                ' deleted.
                Portal.ImportTable(r, db, False, boi, True, BusinessObjectInfo.ExportDataStyle.SynchronizeNoLocalDelete, Nothing)
                r.Close()
                f.Close()
            Next

            ' ImportTable can leave references under "ImportResolveLater" on the script. They are
            ' resolved once, after all files are read and before the script runs.
            Dim ToBeResolvedLater As Collections.ArrayList = CType(db("ImportResolveLater"), Collections.ArrayList)

            If Not ToBeResolvedLater Is Nothing Then
                ResolveStruct.Resolve(Portal, db, ToBeResolvedLater)
            End If

            db.Execute()
            db.Dispose()
        End Sub

    End Class

End Namespace
