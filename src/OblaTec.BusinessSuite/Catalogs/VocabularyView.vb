' Adds vocabulary maintenance actions to a search view: Excel export and import of caption
' vocabulary, conversion of inline caption and description texts of group members into vocabulary
' references, and removal of those references. OnCreate registers the menus, OnLayout places them
' in the result grid's toolbar (the two bulk actions only for one role), and
' OnMenuItemClickInternal dispatches left clicks by key. Each bulk action walks the group members
' and queues work into one transactional DBScript while moving the status progress bar: the outer
' loop sets a cumulative target, and each inner call spreads its share over rows. Conversion keeps
' a table of existing caption texts so identical texts share one vocabulary item. OverviewCatalog
' routes deletion in a catalog grid to the catalog's own delete method.
Imports OblaTec.BW2Browser
Imports OblaTec.BW2Browser.Controls
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Database
Imports OblaTec.BW2Browser.Tools
Imports OblaTec.BW2Browser.Tools.OfficeIntegration.Excel

Namespace Catalogs
	Public Class VocabularyView
		Inherits BusinessSuiteBase

		''' <summary>
		''' These keys are also used by OnLayout and the click handler to find the menus, so all
		''' three places must use the same strings.
		''' </summary>
		Protected Overrides Sub OnCreate()
			MyBase.OnCreate()

			Me.Menus.Add("ExcelExportCaptions", "ExcelExportCaptions", "excelexport2", "ExcelExportCaptions")
			Me.Menus.Add("ExcelImportCaptions", "ExcelImportCaptions", "excelimport", "ExcelImportCaptions")

            Me.Menus.Add("ConvertToVocabulary", "ConvertToVocabulary", "convert", "ConvertToVocabulary")
            Me.Menus.Add("UnlinkVocabularyReference", "UnlinkVocabularyReference", "convert", "UnlinkVocabularyReference")
        End Sub

        Protected Overrides Sub OnLayout()
			MyBase.OnLayout()

			' Toolbar entries are added only while the view is visible. Export and import go into
			' a new cell for every user; the conversion actions follow a separator only for
			' holders of the role.
			If Me.Visible Then
				Dim Grid As TreeGrid = DirectCast(Host.Control("TreeGridSearchResult"), TreeGrid)
                Dim MenuIndex As Integer = Grid.ToolBar.AddCell(False)
                Grid.ToolBar.Add(Menus("ExcelExportCaptions"), False, MenuIndex)
                Grid.ToolBar.Add(Menus("ExcelImportCaptions"), False, MenuIndex)

                If Portal.User.IsInRole("e9454279-6ebb-4c73-86db-0e23515a124c") Then
                    Grid.ToolBar.AddSeparator(MenuIndex)
                    Grid.ToolBar.Add(Menus("ConvertToVocabulary"), True, MenuIndex)
                    Grid.ToolBar.Add(Menus("UnlinkVocabularyReference"), True, MenuIndex)
                End If
            End If
        End Sub

		Protected Overrides Sub OnMenuItemClickInternal(ByVal sender As OblaTec.BW2Browser.Tools.MenuItem, ByVal Button As System.Windows.Forms.MouseButtons)
			MyBase.OnMenuItemClickInternal(sender, Button)

			' Only the left button triggers an action; any other button gets just the base
			' handling.
			If Button = Windows.Forms.MouseButtons.Left Then
				Select Case sender.Key
					Case "ExcelExportCaptions"
                        ' Captions are joined to items for the GUID and to dimensions for the
                        ' code, both on Caption_ID, and filtered to the caption vocabulary type.
                        ' The ItemGUID alias is the key column the import below looks for.
                        Dim SQL As String = "SELECT Item_GUID AS ItemGUID, Dimension_Code, Caption_Caption01, Caption_Caption02, Caption_Caption03, Caption_Caption04, Caption_Caption05"
                        SQL += " FROM terpCaptions INNER JOIN tbw2Items ON Item_ID = Caption_ID "
                        SQL += " INNER JOIN terpDimensions ON Dimension_ID = Caption_ID "
                        SQL += " WHERE Caption_BOID = " & Portal.GetItemIDbyGUID("d3ff8197-f058-43e9-81f9-4a95ebf26198") ' Vocabulary

                        Dim excelExport As New SystemSolution.ExcelExport(Me, SQL)
                        excelExport.Export()

                    Case "ExcelImportCaptions"
                        ' The key column name must match the alias used in the export SQL.
                        Dim Import As New SystemSolution.ExcelImport(Me, "ItemGUID")
                        Import.Import(1, 1, 2)

                    Case "ConvertToVocabulary"
                        ConvertToVocabulary(Portal)

                    Case "UnlinkVocabularyReference"
                        UnlinkVocabularyReference(Portal)
                End Select
			End If
		End Sub

#Region "ConvertToVocabulary"
        ''' <summary>
        ''' Maps each caption vocabulary item's key text to its Caption_ID. The key is the five
        ''' texts joined by single spaces, the same form ConvertToVocabularyInner builds. When two
        ''' items share a key, the later row overwrites the earlier one.
        ''' </summary>
        Private Shared Function GetExistingVocabularCaptions(ByVal Portal As Portal) As Hashtable
            GetExistingVocabularCaptions = New Hashtable
            Dim tbl As Table = Portal.GetTable("SELECT Caption_ID, Caption_Caption01 + ' ' + Caption_Caption02 + ' ' + Caption_Caption03 + ' ' + Caption_Caption04 + ' ' + Caption_Caption05 AS CaptionKey" _
                                             & " FROM terpCaptions" _
                                             & " WHERE Caption_BOID = " & Portal.GetItemIDbyGUID("d3ff8197-f058-43e9-81f9-4a95ebf26198"))
            For iLoop01 As Integer = 0 To tbl.RowCount - 1
                GetExistingVocabularCaptions.Item(CType(tbl.GetValue(iLoop01, "CaptionKey"), String)) = CType(tbl.GetValue(iLoop01, "Caption_ID"), String)
            Next
        End Function

        ''' <summary>
        ''' For one item type and one table, this reads every row and builds its text key. It then
        ''' reuses a matching vocabulary item or creates a new one, and queues the update of the
        ''' row's reference column. MaxPercent of progress is spread over the rows, on top of the
        ''' value read at the start.
        ''' </summary>
        Private Shared Sub ConvertToVocabularyInner(ByVal DBS As DBScript, ByVal BOInfo As Infos.BusinessObjectInfo, ByVal TableName As String, Optional ByVal MaxPercent As Double = 1, _
                                              Optional ByVal htExistingVocabularCaptions As Hashtable = Nothing)
            Dim tii As Infos.DatabaseTableInfo = DBS.Portal.ConfigurationInfo.GetTableInfo(TableName)
            ' The table kind comes from its name, ignoring case: terpDescriptions2 counts as a
            ' description table and terpCaptions2 as a caption table.
            Dim IsDescriptionTable As Boolean = InStr(TableName, "description", CompareMethod.Text) > 0

            Dim StatusProgressPercent As Double = DBS.Portal.Application.StatusProgressPercent

            Dim ReferencefieldName As String = tii.Prefix & "Referenced_Caption_ID"
            If IsDescriptionTable = True Then ReferencefieldName = tii.Prefix & "Referenced_Description_ID"
            Dim BaseFieldName As String = "Caption"
            If IsDescriptionTable = True Then BaseFieldName = "Description"

            Dim tblItems As Table = DBS.Portal.GetTable("SELECT * FROM " & TableName & " WHERE " + tii.Prefix + "BOID = " & BOInfo.ID)

            For iLoop01 As Integer = 0 To tblItems.RowCount - 1
                Dim ID As Long = CType(tblItems.GetValue(iLoop01, tii.Prefix + "ID"), Long)

                Dim CaptionKey As String = ""
                For iLoop02 As Integer = 1 To 5
                    ' Each text is followed by one space; the last space is removed below so the
                    ' key matches the stored keys.
                    CaptionKey += CStr(tblItems.GetValue(iLoop01, tii.Prefix & BaseFieldName & Format$(iLoop02, "00"))) & " "
                Next
                ' For example, texts "Red", "Car", "", "", "" build "Red Car" plus four spaces,
                ' which becomes "Red Car" plus three spaces. That equals the SQL key 'Red'+'
                ' '+'Car'+' '+''+' '+''+' '+''.
                CaptionKey = Left(CaptionKey, Len(CaptionKey) - 1)
                ' Rows whose texts are all blank get no vocabulary item and keep their reference
                ' unchanged, but they still advance the progress bar.
                If Trim(CaptionKey) <> "" Then
                    Dim CaptionID As String = ""
                    ' A lookup happens only when a non-empty table is given. Description tables
                    ' are called without one, so every non-blank description row gets its own new
                    ' vocabulary item.
                    If htExistingVocabularCaptions IsNot Nothing AndAlso htExistingVocabularCaptions.Count > 0 Then
                        If Trim(CaptionKey) <> "" Then
                            If htExistingVocabularCaptions.ContainsKey(CaptionKey) = True Then
                                CaptionID = CStr(htExistingVocabularCaptions.Item(CaptionKey))
                            Else
                                CaptionID = ""
                            End If
                        End If
                    End If

                    If CaptionID = "" Then
                        ' The new item stores the source type's ID and the five trimmed texts, and
                        ' sets TranslationPending for each text that is empty.
                        Dim bi As BusinessItem = Nothing
                        If IsDescriptionTable = True Then
                            bi = DBS.Portal.CreateItem("bdf1987e-c861-48a0-9681-01c5427dd8df", True)  ' Description
                        Else
                            bi = DBS.Portal.CreateItem("d3ff8197-f058-43e9-81f9-4a95ebf26198", True)  ' Caption
                        End If
                        bi.Properties("Dimension_Custom2_Item_ID").ManagedValue = BOInfo.ID
                        For iLoop02 As Integer = 1 To 5
                            Dim BaseFieldNameNumber As String = Format$(iLoop02, "00")
                            Dim FieldValue As String = Trim(CStr(tblItems.GetValue(iLoop01, tii.Prefix + BaseFieldName + BaseFieldNameNumber)) & "")
                            bi.Properties(BaseFieldName & "_" & BaseFieldName & BaseFieldNameNumber).ManagedValue = FieldValue
                            bi.Properties("TranslationPending_" & BaseFieldNameNumber).ManagedValue = (FieldValue = "")
                        Next iLoop02
                        ' The save is queued into the same script. CaptionID then holds what
                        ' ResolveID returns for the new GUID, and that value is concatenated into
                        ' the UPDATE below. Storing it in the table lets later rows with the same
                        ' key reuse this item instead of creating another.
                        bi.SaveAndCloseToDBScript(DBS, False)
                        CaptionID = ResolveID.GetResolverString(DBS, bi.GUID)
                        If htExistingVocabularCaptions IsNot Nothing Then
                            htExistingVocabularCaptions.Item(CaptionKey) = CaptionID
                        End If
                    End If

                    DBS.AddSQL("UPDATE " & TableName & " SET " + ReferencefieldName + "=" & CaptionID & " WHERE " + tii.Prefix + "ID = " & ID)
                    DBS.AddWriteMutation(ID, BOInfo.ID)

                End If
                ' For example, with a start of 20, MaxPercent 10 and 4 rows, the first row gives
                ' CInt(2.5) = 2 (banker's rounding), so 22, and the last row gives 30.
                DBS.Portal.Application.StatusProgressPercent = CInt((iLoop01 + 1) / (tblItems.RowCount) * MaxPercent) + StatusProgressPercent
            Next
        End Sub

        ''' <summary>
        ''' Does nothing for a type that is not activated. Without a script, it builds its own
        ''' transactional script and executes it at the end; with one, it only queues. The table is
        ''' passed ByRef, so one built here flows back to the caller.
        ''' </summary>
        Friend Shared Sub ConvertToVocabulary(ByVal Portal As Portal, ByVal BOGUID As String, Optional ByVal DBS As DBScript = Nothing, Optional ByVal MaxPercent As Double = 1, Optional ByRef htExistingVocabularCaptions As Hashtable = Nothing)
            If Vocabulary.IsActivated(Portal, BOGUID) = False Then Return

            Dim dbsCreated As Boolean = False
            If DBS Is Nothing Then
                DBS = Portal.CreateDBScript
                DBS.AddBeginTransaction()
                DBS.AddCommitAllTransactionsOnExecute()
                dbsCreated = True
            End If
            If htExistingVocabularCaptions Is Nothing Then
                htExistingVocabularCaptions = GetExistingVocabularCaptions(Portal)
            End If

            Dim BOI As Infos.BusinessObjectInfo = DBS.Portal.ConfigurationInfo.BusinessObjectInfos(BOGUID)

            Dim Do_Caption_Referenced_Caption_ID As Boolean = BOI.PropertyInfos.KeyExists("Caption_Referenced_Caption_ID") AndAlso BOI.PropertyInfos("Caption_Referenced_Caption_ID").BrowseGUID <> ""
            Dim Do_Caption2_Referenced_Caption_ID As Boolean = BOI.PropertyInfos.KeyExists("Caption2_Referenced_Caption_ID") AndAlso BOI.PropertyInfos("Caption2_Referenced_Caption_ID").BrowseGUID <> ""
            Dim Do_Description_Referenced_Description_ID As Boolean = BOI.PropertyInfos.KeyExists("Description_Referenced_Description_ID") AndAlso BOI.PropertyInfos("Description_Referenced_Description_ID").BrowseGUID <> ""
            Dim Do_Description2_Referenced_Description_ID As Boolean = BOI.PropertyInfos.KeyExists("Description2_Referenced_Description_ID") AndAlso BOI.PropertyInfos("Description2_Referenced_Description_ID").BrowseGUID <> ""

            ' CInt(True) is -1, so Math.Abs turns each flag into 1 and DoCount is the number of
            ' tables to convert. When it is 0, the Double division gives infinity or NaN, but no
            ' inner call then uses it.
            Dim DoCount As Integer = CInt(Math.Abs(CInt(Do_Caption_Referenced_Caption_ID))) + CInt(Math.Abs(CInt(Do_Caption2_Referenced_Caption_ID))) _
                                   + CInt(Math.Abs(CInt(Do_Description_Referenced_Description_ID))) + Math.Abs(CInt(Do_Description2_Referenced_Description_ID))
            MaxPercent /= DoCount

            ' Both caption tables share the text table. The description tables below receive none.
            If Do_Caption_Referenced_Caption_ID = True Then
                ConvertToVocabularyInner(DBS, BOI, "terpCaptions", MaxPercent, htExistingVocabularCaptions)
            End If

            If Do_Caption2_Referenced_Caption_ID = True Then
                ConvertToVocabularyInner(DBS, BOI, "terpCaptions2", MaxPercent, htExistingVocabularCaptions)
            End If

            If Do_Description_Referenced_Description_ID = True Then
                ConvertToVocabularyInner(DBS, BOI, "terpDescriptions", MaxPercent)
            End If

            If Do_Description2_Referenced_Description_ID = True Then
                ConvertToVocabularyInner(DBS, BOI, "terpDescriptions2", MaxPercent)
            End If

            If dbsCreated = True Then
                DBS.Execute()
            End If
        End Sub

        ''' <summary>
        ''' Converts every group member in one script. The Return inside Try still runs Finally,
        ''' which hides the progress bar again. Exceptions are logged, not rethrown.
        ''' </summary>
        Friend Shared Sub ConvertToVocabulary(ByVal Portal As Portal)
            Try
                Portal.Application.StatusProgressVisible = True
                If Vocabulary.IsActivated(Portal) = False Then Return

                Portal.Application.StatusProgressText = Portal.Translation.GetFieldCurrentCaption("ConvertToVocabulary", Portal.Application.StartItem.BusinessSolution.GUID)
                Dim DBS As DBScript = Portal.CreateDBScript
                DBS.AddBeginTransaction()
                DBS.AddCommitAllTransactionsOnExecute()

                Dim htExistingVocabularCaptions As Hashtable = GetExistingVocabularCaptions(Portal)

                Dim ListOfAvailableBOGUID As String() = Split(DBS.Portal.ConfigurationInfo.BusinessObjectGroupInfos("cfd60cbc-5ac3-47c3-a918-918dd6df6079").MembersGUID, ",")
                For iLoop01 = 0 To ListOfAvailableBOGUID.GetUpperBound(0)
                    ' Target is the cumulative percent after this member; with 4 members it is 25,
                    ' 50, 75 and 100. The call receives only the gap above the current progress,
                    ' for example 50 - 25 = 25.
                    Dim MaxPercent As Double = CType(((iLoop01 + 1) / (ListOfAvailableBOGUID.GetUpperBound(0) + 1)) * 100, Double)
                    ConvertToVocabulary(Portal, ListOfAvailableBOGUID(iLoop01), DBS, MaxPercent - Portal.Application.StatusProgressPercent, htExistingVocabularCaptions)
                    Portal.Application.StatusProgressPercent = MaxPercent
                Next

                ' All queued statements run here in a single transaction.
                DBS.Execute()
                Portal.Application.StatusProgressPercent = 100
            Catch ex As Exception
                Portal.Trace.Log(ex, Portal)
            Finally
                Portal.Application.StatusProgressVisible = False
            End Try
        End Sub
#End Region

#Region "UnlinkVocabularyReference"
        ''' <summary>
        ''' Clears the reference column for rows of the type that have one set. The caller's script
        ''' is executed mid-loop: first after the 100th row, then every 99 rows. Each run commits
        ''' everything queued so far, including the caller's earlier statements, and opens a new
        ''' transaction for the rest.
        ''' </summary>
        Private Shared Sub UnlinkVocabularyReferenceInner(ByVal DBS As DBScript, ByVal BOInfo As Infos.BusinessObjectInfo, ByVal TableName As String, Optional ByVal MaxPercent As Double = 1)
            Dim tii As Infos.DatabaseTableInfo = DBS.Portal.ConfigurationInfo.GetTableInfo(TableName)
            Dim IsDescriptionTable As Boolean = InStr(TableName, "description", CompareMethod.Text) > 0

            Dim StatusProgressPercent As Double = DBS.Portal.Application.StatusProgressPercent

            Dim ReferencefieldName As String = tii.Prefix & "Referenced_Caption_ID"
            If IsDescriptionTable = True Then ReferencefieldName = tii.Prefix & "Referenced_Description_ID"
            Dim SQLCounter As Integer = 1

            ' Only rows with a non-null reference are read, so rows already unlinked get no update
            ' and no mutation.
            Dim tblItems As Table = DBS.Portal.GetTable("SELECT * FROM " & TableName & " WHERE " + tii.Prefix + "BOID = " & BOInfo.ID & " AND (NOT " & ReferencefieldName & " IS NULL)")

            For iLoop01 As Integer = 0 To tblItems.RowCount - 1
                Dim ID As Long = CType(tblItems.GetValue(iLoop01, tii.Prefix + "ID"), Long)

                DBS.AddSQL("UPDATE " & TableName & " SET " + ReferencefieldName + "=NULL WHERE " + tii.Prefix + "ID = " & ID)
                DBS.AddWriteMutation(ID, BOInfo.ID)

                DBS.Portal.Application.StatusProgressPercent = CInt((iLoop01 + 1) / (tblItems.RowCount) * MaxPercent) + StatusProgressPercent
                If SQLCounter > 99 Then
                    SQLCounter = 1
                    DBS.Execute()
                    DBS.AddBeginTransaction()
                    DBS.AddCommitAllTransactionsOnExecute()
                End If
                SQLCounter += 1
            Next
        End Sub

        ''' <summary>
        ''' Unlike conversion, there is no activation check and the property only has to exist; its
        ''' BrowseGUID is not tested. MaxPercent is split evenly across the tables processed.
        ''' </summary>
        Friend Shared Sub UnlinkVocabularyReference(ByVal Portal As Portal, ByVal BOGUID As String, Optional ByVal DBS As DBScript = Nothing, Optional ByVal MaxPercent As Double = 1)
            ' An own script is created only when none is passed in; then this method executes it
            ' at the end, otherwise the caller does.
            Dim dbsCreated As Boolean = False
            If DBS Is Nothing Then
                DBS = Portal.CreateDBScript
                DBS.AddBeginTransaction()
                DBS.AddCommitAllTransactionsOnExecute()
                dbsCreated = True
            End If

            Dim BOI As Infos.BusinessObjectInfo = DBS.Portal.ConfigurationInfo.BusinessObjectInfos(BOGUID)

            ' CInt(True) is -1, so Math.Abs counts each existing property as 1. The guard keeps
            ' MaxPercent unchanged when none exists.
            Dim DoCount As Integer = Math.Abs(CInt(BOI.PropertyInfos.KeyExists("Caption_Referenced_Caption_ID"))) + Math.Abs(CInt(BOI.PropertyInfos.KeyExists("Caption2_Referenced_Caption_ID"))) _
                                   + Math.Abs(CInt(BOI.PropertyInfos.KeyExists("Description_Referenced_Description_ID"))) + Math.Abs(CInt(BOI.PropertyInfos.KeyExists("Description2_Referenced_Description_ID")))
            If DoCount > 0 Then MaxPercent /= DoCount

            If BOI.PropertyInfos.KeyExists("Caption_Referenced_Caption_ID") = True Then
                UnlinkVocabularyReferenceInner(DBS, BOI, "terpCaptions", MaxPercent)
            End If

            If BOI.PropertyInfos.KeyExists("Caption2_Referenced_Caption_ID") = True Then
                UnlinkVocabularyReferenceInner(DBS, BOI, "terpCaptions2", MaxPercent)
            End If

            If BOI.PropertyInfos.KeyExists("Description_Referenced_Description_ID") = True Then
                UnlinkVocabularyReferenceInner(DBS, BOI, "terpDescriptions", MaxPercent)
            End If

            If BOI.PropertyInfos.KeyExists("Description2_Referenced_Description_ID") = True Then
                UnlinkVocabularyReferenceInner(DBS, BOI, "terpDescriptions2", MaxPercent)
            End If

            If dbsCreated = True Then
                DBS.Execute()
            End If
        End Sub

        ''' <summary>
        ''' Unlinks every group member without checking whether it is activated. Finally hides the
        ''' progress bar even after a logged exception.
        ''' </summary>
        Friend Shared Sub UnlinkVocabularyReference(ByVal Portal As Portal)
            Try
                Portal.Application.StatusProgressVisible = True

                Portal.Application.StatusProgressText = Portal.Translation.GetFieldCurrentCaption("UnlinkVocabularyReference", Portal.Application.StartItem.BusinessSolution.GUID)
                Dim DBS As DBScript = Portal.CreateDBScript
                DBS.AddBeginTransaction()
                DBS.AddCommitAllTransactionsOnExecute()

                Dim ListOfAvailableBOGUID As String() = Split(DBS.Portal.ConfigurationInfo.BusinessObjectGroupInfos("cfd60cbc-5ac3-47c3-a918-918dd6df6079").MembersGUID, ",")
                For iLoop01 = 0 To ListOfAvailableBOGUID.GetUpperBound(0)
                    Dim MaxPercent As Double = CType(((iLoop01 + 1) / (ListOfAvailableBOGUID.GetUpperBound(0) + 1)) * 100, Double)
                    ' Passes only the remainder up to the target, as conversion does.
                    UnlinkVocabularyReference(Portal, ListOfAvailableBOGUID(iLoop01), DBS, MaxPercent - Portal.Application.StatusProgressPercent)
                    Portal.Application.StatusProgressPercent = MaxPercent
                Next

                ' Executes whatever the inner batches have not already committed.
                DBS.Execute()
                Portal.Application.StatusProgressPercent = 100
            Catch ex As Exception
                Portal.Trace.Log(ex, Portal)
            Finally
                Portal.Application.StatusProgressVisible = False
            End Try
        End Sub
#End Region
    End Class

    ''' <summary>
    ''' Replaces the default delete in the TGCatalogs grid. It marks the event handled, opens the
    ''' item whose Catalog_ID it reads from the grid's table, and calls DeleteCatalog on it.
    ''' </summary>
    Public Class OverviewCatalog
        Inherits OblaTec.BW2Browser.BusinessObjects.BusinessItem

        Protected Overrides Sub OnControlEvent(ByVal sender As OblaTec.BW2Browser.Forms.Control, ByVal e As OblaTec.BW2Browser.Forms.ControlEventArg)
            MyBase.OnControlEvent(sender, e)
            If sender.Name = "TGCatalogs" AndAlso e.Name = "MenuItem.DeleteItem" Then
                e.Handled = True

                Dim catalogItem As OblaTec.BW2Browser.BusinessObjects.BusinessItem = Nothing
                Try
                    ' If the opened item is not a Catalog, DirectCast throws. Finally still closes
                    ' any item that was opened, whether the delete succeeded or failed.
                    catalogItem = MyBase.OpenItem(CLng(DirectCast(sender, OblaTec.BW2Browser.Controls.TreeGrid).InnerTable.GetValue("Catalog_ID")), OblaTec.BW2Browser.BusinessObjects.BusinessItem.OpenStyle.Normal, Nothing)
                    DirectCast(catalogItem, Catalog).DeleteCatalog()
                Finally
                    If catalogItem Is Nothing = False Then
                        catalogItem.Close()
                        catalogItem = Nothing
                    End If
                End Try
            End If
        End Sub
    End Class
End Namespace
