' Builds and maintains the in-memory tables that a business object's editor shows in its property,
' action and calculated-property grids, and keeps the editor's controls in step with the object's
' settings. Each table is deserialized from a byte-array property when one is stored, else created
' empty, and then given a standard set of columns so that grids and code can read every column by
' name. OnLayout binds these tables to the host's TreeGrid controls and wires their menus,
' building the property table on demand if it is still Nothing. OnPropertyChanged reacts to edits
' of specific properties: it refreshes tables, toggles the cache inputs, shows or hides
' containers, and mirrors the two business-solution GUID properties.
Imports System.ComponentModel
Imports System.IO
Imports System.Threading
Imports System.Globalization

Imports OblaTec.BW2Global
Imports OblaTec.BW2Browser.Infos
Imports OblaTec.BW2Browser.Controls
Imports OblaTec.BW2Browser.Tools
Imports OblaTec.BW2Browser.Forms
Imports OblaTec.BW2Browser.BusinessObjects.BusinessObject
Imports System.Runtime.Remoting.Contexts

Namespace BusinessObjects

	Partial Public Class BusinessObjectBase
        Inherits OverridableBusinessItem


#Region "Properties"


        ''' <summary>
        ''' Creates GetPropTable, the table that gets shown in the editor's property tab.
        ''' </summary>
        Private Sub GetPropTable()
			' Stays Nothing unless stored bytes are present, and that decides below between a
			' fresh table and the stored one.
			Dim tbProperties As Table
			tbProperties = Nothing
			If Me.Properties("TableProperties").Value IsNot Nothing Then
				' The stored value must be a Byte array; any other non-null type makes CType throw
				' here, and nothing in this method catches it.
				Dim b() As Byte = CType(Me.Properties("TableProperties").Value, Byte())
				' SetBytes moet 1e zijn indien verkregen uit properties !
				tbProperties = New Table
				tbProperties.SetBytes(b)
				' Columns(name) with a string returns whether the column exists, which is how
				' every If Not Columns(...) guard in this file avoids adding a column twice; these
				' two are ensured before CheckInvalid sees the stored table.
				If Not tbProperties.Columns("DBDefault") Then tbProperties.Columns.Add("DBDefault", DataTypeEnum.tString)
				If Not tbProperties.Columns("SynchronizeWithProperty") Then tbProperties.Columns.Add("SynchronizeWithProperty", DataTypeEnum.tString)
			End If

			' A fresh table gets the full standard layout from AddTableFields, while a stored one
			' is passed through CheckInvalid with the "table" tag before it replaces
			' m_tbProperties.
			If tbProperties Is Nothing Then
                ' Beide moeten initieel gebeuren
                m_tbProperties = New Table
                AddTableFields(m_tbProperties)
            Else
                CheckInvalid(tbProperties, "table")
				m_tbProperties = tbProperties
			End If

            'Easy substitution has no content type
            'Before this moment we've got to change the run of the db upgrader
            If Not m_tbProperties.Columns("ContentType") Then m_tbProperties.Columns.Add("ContentType", DataTypeEnum.tByte)

            'New property with the 3.9 version
            If Not m_tbProperties.Columns("MaxLength") Then m_tbProperties.Columns.Add("MaxLength", DataTypeEnum.tByte)

            'New property with the 3.6 version
            If Not m_tbProperties.Columns("AllowNull") Then m_tbProperties.Columns.Add("AllowNull", DataTypeEnum.tBoolean)

            'New property with 4.0 version, but also added here to fix support tickets
            If Not m_tbProperties.Columns("DeleteMethod") Then m_tbProperties.Columns.Add("DeleteMethod", DataTypeEnum.tByte)

            'New property with the 3.9 version
            If Not m_tbProperties.Columns("Editable") Then m_tbProperties.Columns.Add("Editable", DataTypeEnum.tByte)

            'All properties which were added to the mappedproperties but not yet here
            If Not m_tbProperties.Columns("RegularExpression") Then m_tbProperties.Columns.Add("RegularExpression", DataTypeEnum.tString)
            If Not m_tbProperties.Columns("UniqueStatement") Then m_tbProperties.Columns.Add("UniqueStatement", DataTypeEnum.tString)

            ' The autonumber and lookup columns are also in AddTableFields, so only a stored table
            ' can lack them.
            If Not m_tbProperties.Columns("AutoNumber") Then m_tbProperties.Columns.Add("AutoNumber", DataTypeEnum.tByte)
            If Not m_tbProperties.Columns("AutoNumberKey") Then m_tbProperties.Columns.Add("AutoNumberKey", DataTypeEnum.tString)
            If Not m_tbProperties.Columns("LookUp") Then m_tbProperties.Columns.Add("LookUp", DataTypeEnum.tByte)
            If Not m_tbProperties.Columns("LookUpKey") Then m_tbProperties.Columns.Add("LookUpKey", DataTypeEnum.tString)
            If Not m_tbProperties.Columns("LookUpDestField") Then m_tbProperties.Columns.Add("LookUpDestField", DataTypeEnum.tString)
            If Not m_tbProperties.Columns("RequiresValue") Then m_tbProperties.Columns.Add("RequiresValue", DataTypeEnum.tBoolean)
            If Not m_tbProperties.Columns("RecommendedValue") Then m_tbProperties.Columns.Add("RecommendedValue", DataTypeEnum.tBoolean)
            If Not m_tbProperties.Columns("SQL_Calculation") Then m_tbProperties.Columns.Add("SQL_Calculation", DataTypeEnum.tString)
            If Not m_tbProperties.Columns("UpdateParentBOProperty") Then m_tbProperties.Columns.Add("UpdateParentBOProperty", DataTypeEnum.tString)
            If Not m_tbProperties.Columns("UpdateParentUpdateProperty") Then m_tbProperties.Columns.Add("UpdateParentUpdateProperty", DataTypeEnum.tString)
            If Not m_tbProperties.Columns("ValidationRuleRecommendedSQL") Then m_tbProperties.Columns.Add("ValidationRuleRecommendedSQL", DataTypeEnum.tString)

            ' Names and types come from two parallel arrays indexed by the same c: column
            ' MappedProperties(c) gets type MappedPropertyTypes(c). A shorter types array makes
            ' the indexing throw IndexOutOfRangeException, and a longer one leaves its extra
            ' entries unused.
            Try
                For c As Integer = 0 To EditPropertyItem.MappedProperties.GetUpperBound(0)
                    If Not m_tbProperties.Columns(EditPropertyItem.MappedProperties(c)) Then
                        m_tbProperties.Columns.Add(EditPropertyItem.MappedProperties(c), EditPropertyItem.MappedPropertyTypes(c))
                    End If
                Next
            Catch e As IndexOutOfRangeException
                ' The original exception is kept as the inner exception, so the failing index
                ' stays visible to whoever handles the BW2Exception.
                Throw New BW2Global.BW2Exception("EditPropertyItem.MappedProperties must match the EditPropertyItem.MappedPropertyTypes array", e)
            End Try
        End Sub

        ''' <summary>
        ''' Creates and checks the table with the actions, the table that gets shown in the editor's "actions" tab
        ''' </summary>
        ''' <remarks>Extra columns are added if needed to make config from older versions work correctly, but this has to disappear soon.</remarks>
        Private Sub GetActionsTable()
            Dim InTable As Table
            Dim OutTable As Table
            Dim i, j As Integer
            InTable = Nothing
            ' With no stored TableActions bytes the method still continues with an empty table,
            ' giving an action grid with the standard columns and zero rows.
            If Me.Properties("TableActions").Value IsNot Nothing Then
                Dim b() As Byte = CType(Me.Properties("TableActions").Value, Byte())
                InTable = New Table
                ' SetBytes moet 1e zijn indien verkregen uit properties !
                InTable.SetBytes(b)
            End If

            ' Beide moeten initieel gebeuren
            If InTable Is Nothing Then
                m_tbActions = New Table
            Else
                m_tbActions = InTable
            End If

            ' AddActionFields runs on both fresh and stored tables, so m_tbActions carries the
            ' standard action columns before values are copied by name below.
            AddActionFields(m_tbActions)

            ' Eerst voor mooie volgorde zorgen
            OutTable = New Table
            ' OutTable holds the standard columns in their standard order; copying into it by
            ' column name reorders a stored table's columns and drops any column that
            ' AddActionFields does not define.
            AddActionFields(OutTable)
            ' Rows.Add is given the source row count, so OutTable has a row for every index i
            ' before any value is copied into it.
            OutTable.Rows.Add(m_tbActions.RowCount)
            For i = 0 To m_tbActions.RowCount - 1
                For j = 0 To OutTable.Columns.Count - 1
                    ' Only columns present in the source are copied; the others keep OutTable's
                    ' default cell value.
                    If m_tbActions.Columns(OutTable.Columns.Column(j).Name) Then
                        OutTable.SetValue(i, j, m_tbActions.GetValue(i, OutTable.Columns.Column(j).Name))
                    End If
                Next
                ' CurrentCaption is computed per row for display: a non-empty CaptionKey is
                ' translated directly, while an empty one falls back to a caption derived from the
                ' action's Type.
                Dim key As String = CStr(m_tbActions.GetValue(i, "CaptionKey"))
                If key = "" Then
                    Select Case CType(m_tbActions.GetValue(i, "Type"), ActionInfo.ActionType)
                        Case ActionInfo.ActionType.CreateItem
                            ' The GUID is extracted from the Parameters string and looked up first
                            ' among business objects, then among business object groups; a GUID
                            ' found only among groups takes that group's CurrentCaption. An
                            ' unmatched GUID yields the translated "Unknown guid" caption, then ":
                            ' ", then the GUID.
                            Dim guid As String = CreateActionItem.GetCreateGUID(CStr(m_tbActions.GetValue(i, "Parameters")))
                            Try
                                If Portal.ConfigurationInfo.BusinessObjectInfos.Exists(guid) Then
                                    key = Portal.ConfigurationInfo.BusinessObjectInfos(guid).CurrentCaption
                                ElseIf Portal.ConfigurationInfo.BusinessObjectGroupInfos.Exists(guid) Then
                                    key = Portal.ConfigurationInfo.BusinessObjectGroupInfos(guid).CurrentCaption
                                Else
                                    key = GetCaptionByKey("Unknown guid") & ": " & guid
                                End If
                            Catch ex As Exception
                                ' Any lookup failure shows the exception message as the caption
                                ' instead of aborting the table build.
                                key = ex.Message
                            End Try
                        Case ActionInfo.ActionType.AddAttachment
                            key = GetCaptionByKey("addattachment")
                        Case ActionInfo.ActionType.Separator
                            ' Separators display as a fixed dash string, not a translated caption.
                            key = "-----"
                        Case Else
                            ' Other types with an empty key, including PhoneCall and SendEmail in
                            ' this method, are translated from the empty key;
                            ' UpdateCurrentCaptionsForTable gives those two their own structure
                            ' captions instead.
                            key = GetCaptionByKey(key)
                    End Select
                Else
                    key = GetCaptionByKey(key)
                End If
                ' The caption is written to OutTable, so the displayed text exists only on the
                ' normalized copy, and the copy needs a CurrentCaption column from
                ' AddActionFields.
                OutTable.SetValue(i, "CurrentCaption", key)
            Next
            ' The reordered copy replaces the loaded table, so the grid and later code see only
            ' the standard columns.
            m_tbActions = OutTable
        End Sub

        ''' <summary>
		''' Vertaal de actielijst in tb. Voor vertaling op phoneticcall- en mailnamen wordt de hardcoded lijst gestructureerd (vb. ActionPrefix_Structure_Email)
		''' </summary>
		''' <param name="tb">Tabel met acties</param>
		Private Sub UpdateCurrentCaptionsForTable(ByVal tb As Table)
            Dim c As Integer
            Try
                ' Applies the same caption rules as GetActionsTable to a caller-supplied table and
                ' writes CurrentCaption in place. The Try wraps the whole loop, so a failure stops
                ' processing: earlier rows keep their new captions and later rows keep the
                ' CurrentCaption they already had.
                For c = 0 To tb.RowCount - 1
                    'Zet bij iedere taal in de actielijst de juiste caption
                    Dim key As String = CStr(tb.GetValue(c, "CaptionKey"))
                    If key = "" Then
                        Select Case CType(tb.GetValue(c, "Type"), ActionInfo.ActionType)
                            Case ActionInfo.ActionType.CreateItem
                                ' A failure while resolving a CreateItem caption is caught inside
                                ' this row and shown as the exception message, so it never reaches
                                ' the outer handler.
                                Dim guid As String = CreateActionItem.GetCreateGUID(CStr(tb.GetValue(c, "Parameters")))
                                Try
                                    If Portal.ConfigurationInfo.BusinessObjectInfos.Exists(guid) Then
                                        key = Portal.ConfigurationInfo.BusinessObjectInfos(guid).CurrentCaption
                                    ElseIf Portal.ConfigurationInfo.BusinessObjectGroupInfos.Exists(guid) Then
                                        key = Portal.ConfigurationInfo.BusinessObjectGroupInfos(guid).CurrentCaption
                                    Else
                                        key = GetCaptionByKey("Unknown guid") & ": " & guid
                                    End If
                                Catch ex As Exception
                                    key = ex.Message
                                End Try
                            Case ActionInfo.ActionType.AddAttachment
                                key = GetCaptionByKey("addattachment")
                            ' PhoneCall and SendEmail rows without a CaptionKey get fixed
                            ' structure captions rather than a translation of the empty key.
                            Case ActionInfo.ActionType.PhoneCall
                                key = GetCaptionByKey("ActionPrefix_Structure_PhoneCall")
                            Case ActionInfo.ActionType.SendEmail
                                key = GetCaptionByKey("ActionPrefix_Structure_Email")
                            Case ActionInfo.ActionType.Separator
                                key = "-----"
                            Case Else
                                key = GetCaptionByKey(key)
                        End Select
                    Else
                        key = GetCaptionByKey(key)
                    End If
                    tb.SetValue(c, "CurrentCaption", key)
                Next c
            Catch
                'wanneer tb niet uit crc is gegenereerd kan actionid ongeldig zijn
            End Try
        End Sub

        ''' <summary>
        ''' Initializes m_tbCalculatedProperties and fills its columns
        ''' </summary>
        ''' <remarks>Extra columns are added if needed to make config from older versions work correctly, but this has to disappear soon.</remarks>
        Private Sub GetCalculatedPropertiesTable()
            ' Every path, including any exception, ends with m_tbCalculatedProperties holding the
            ' stream columns plus SQL_Calculation; the catch discards any stored rows and starts
            ' with an empty table.
            Try
                ' Hier wordt dezelfde lijst gebruikt als de Stream Properties
                If Not Properties.Exists("TableCalculatedProperties") Then
                    ' berekende streams bijvoegen in functie stream to map
                    m_tbCalculatedProperties = New Table
                    ' Calculated properties share the stream-property column set, with
                    ' SQL_Calculation added on top.
                    AddStreamTableFields(m_tbCalculatedProperties)
                    m_tbCalculatedProperties.Columns.Add("SQL_Calculation", DataTypeEnum.tString)
                    Exit Sub
                End If

                ' Kolommen toevoegen nav wijziging tussen BO versies
                Dim InTable As Table
                Dim OutTable As Table
                Dim i, j As Integer
                InTable = Nothing
                ' A property that exists but holds Nothing leads to the same fresh empty table as
                ' a missing property.
                If Me.Properties("TableCalculatedProperties").Value IsNot Nothing Then
                    Dim b() As Byte = CType(Me.Properties("TableCalculatedProperties").Value, Byte())
                    InTable = New Table
                    ' SetBytes moet 1e zijn indien verkregen uit properties !
                    InTable.SetBytes(b)
                End If

                ' Beide moeten initieel gebeuren
                If InTable Is Nothing Then
                    m_tbCalculatedProperties = New Table
                    AddStreamTableFields(m_tbCalculatedProperties)
                    m_tbCalculatedProperties.Columns.Add("SQL_Calculation", DataTypeEnum.tString)
                Else
                    ' Stored tables are checked by CheckInvalid with the "calculate" tag; fresh
                    ' tables skip that check.
                    CheckInvalid(InTable, "calculate")
                    m_tbCalculatedProperties = InTable
                End If

                'De properties eerst omzetten zodanig dat rows naar boven bewegen nav verplaatsen in parent
                OutTable = New Table
                ' OutTable matches a fresh table's columns and order, so copying by name
                ' normalizes a stored table's column order and drops unknown columns.
                AddStreamTableFields(OutTable)
                OutTable.Columns.Add("SQL_Calculation", DataTypeEnum.tString)

                ' One empty row is added per source row before values are copied by index.
                OutTable.Rows.Add(m_tbCalculatedProperties.RowCount)
                For i = 0 To m_tbCalculatedProperties.RowCount - 1
                    For j = 0 To OutTable.Columns.Count - 1
                        If m_tbCalculatedProperties.Columns(OutTable.Columns.Column(j).Name) Then
                            OutTable.SetValue(i, j, m_tbCalculatedProperties.GetValue(i, OutTable.Columns.Column(j).Name))
                        End If
                    Next
                Next
                ' The normalized copy replaces the loaded or fresh table that is bound to the grid
                ' in OnLayout.
                m_tbCalculatedProperties = OutTable
            Catch
                m_tbCalculatedProperties = New Table
                AddStreamTableFields(m_tbCalculatedProperties)
                m_tbCalculatedProperties.Columns.Add("SQL_Calculation", DataTypeEnum.tString)
            End Try
        End Sub
#End Region


        ''' <summary>
        ''' Binds each editor grid to its table and sets up its menus after the base layout has run.
        ''' It expects Host and the controls TGProperties, TGActions, TGStreamProperties and
        ''' TGBusinessObjectGroups to exist, and tolerates only a missing TGCalculatedProperties.
        ''' </summary>
        Protected Overrides Sub OnLayout()
            MyBase.OnLayout()

            ' The window caption is the translated base caption, followed by ": " and this
            ' object's configured caption only when its ID is found in the configuration;
            ' otherwise it is just the base caption.
            Dim capt As String = ""
            If Portal.ConfigurationInfo.BusinessObjectInfos.Exists(Me.ID) Then
                capt &= ": " & Portal.ConfigurationInfo.BusinessObjectInfos(Me.ID).CurrentCaption
            End If
            Host.CaptionKey = GetCaptionByKey("BusinessObject_6757bd16-bb73-4418-96b9-0371e087edee") & capt
            Host.ToolBar.Refresh()

            Dim tg As TreeGrid
            'Properties
            tg = CType(Host("TGProperties"), TreeGrid)
            ' Only the property table is built on demand here; the action, stream, calculated and
            ' group tables are bound as they stand.
            If m_tbProperties Is Nothing Then
                GetPropTable()
            End If
            tg.InnerTable = m_tbProperties

            ' Each grid gets its own MenuBar as its row context menu; m is replaced with a new
            ' instance for the stream and calculated grids rather than reused.
            Dim m As New MenuBar
            m.Add(Menus("CopyProperties"))
            tg.RowContextMenu = m

            'Actions
            tg = CType(Host("TGActions"), TreeGrid)
            tg.InnerTable = m_tbActions

            'vulling toolbar
            Dim group As Integer = tg.ToolBar.AddCell(True)
            tg.ToolBar.Add(Menus("CreateActionWizard"), True, group)
            tg.ToolBar.Add(Menus("CreateActionSeparator"), False, group)
            tg.ToolBar.Add(Menus("CreateActionStructure"), False, group)
            tg.ToolBar.Add(Menus("CreateActionAttachment"), False, group)
            tg.ToolBar.Add(Menus("CopySelectedActions"), False, group)
            tg.ToolBar.Add(Menus("PasteSelectedActions"), False, group)
            tg.ToolBar.Refresh()

            tg.SetTableLevelOrder(True)

            'StreamProperties
            tg = CType(Host("TGStreamProperties"), TreeGrid)
            tg.InnerTable = m_tbStreamProperties
            m = New MenuBar
            m.Add(Menus("AddStreamProperty"))
            m.Add(Menus("RemoveStreamProperty"))
            tg.RowContextMenu = m

            ' The cache inputs and the stream page are refreshed from the current property values
            ' on every layout, because binding the tables above does not set them.
            CheckCacheEnabled()

            SetStreamsEnabled()


            'CalculatedProperties
            'Ophalen van het controlnames moet gebeuren nav de verplaatsing 9/12/2004
            'The controlname does not exist for pre 4.0 macro's
            tg = CType(Host("TGCalculatedProperties"), TreeGrid)
            ' The calculated-properties grid is optional in the layout, hence the Nothing check;
            ' the other grids are used without one.
            If tg IsNot Nothing Then
                tg.InnerTable = m_tbCalculatedProperties
                m = New MenuBar
                m.Add(Menus("AddCalculatedProperty"))
                m.Add(Menus("RemoveCalculatedProperty"))
                tg.RowContextMenu = m
            End If


            'BusinessObjectGroups
            tg = CType(Host("TGBusinessObjectGroups"), TreeGrid)
            tg.InnerTable = m_tbBusinessObjectGroups
            ' Container visibility is applied last, once every grid is bound.
            CheckType()
        End Sub

        ''' <summary>
        ''' Shows the second page of ContainerProperties only when ItemTables mentions the stream
        ''' table; without a Host it does nothing.
        ''' </summary>
        Private Sub SetStreamsEnabled()
            If Me.Host IsNot Nothing Then
                Dim containerProperties As Forms.Container = CType(Host.ControlNames("ContainerProperties"), Forms.Container)
                ' Appending "" turns a Nothing value into an empty string before ToLower, and
                ' invariant lowercasing makes the match case-insensitive. InStr returns a 1-based
                ' position or 0, so any value containing TBW2Streams in any casing shows the page,
                ' and anything else, including an empty value, hides it.
                If InStr((CStr(Me.Properties("ItemTables").Value) & "").ToLower(CultureInfo.InvariantCulture), "tbw2streams") > 0 Then
                    containerProperties.m_Pages(1).Visible = True
                Else
                    containerProperties.m_Pages(1).Visible = False
                End If
            End If
        End Sub

        ''' <summary>
        ''' Handles a change to ItemTables: it refreshes the table-dependent lists first, then the
        ''' stream page.
        ''' </summary>
        Public Sub TablesChanged()
            ' Failures are traced, not rethrown, so SetStreamsEnabled still runs; if RefreshTable
            ' throws, SetCacheListItems is skipped for that call.
            Try
                'als tabel een streamtabel is wordt id opgenomen in trigger tab en omgekeerd
                RefreshTable()
                SetCacheListItems()
            Catch ex As Exception
                'A InMacro is aan het werk
                Portal.m_Trace.BW2Trace(ex, Me)
            End Try

            'Disable streams if stream table is removed
            SetStreamsEnabled()
        End Sub


        ''' <summary>
        ''' Routes changes by property name; names not listed here are ignored.
        ''' </summary>
        Protected Overrides Sub OnPropertyChanged(ByVal sender As BusinessProperty, ByVal OldValue As Object)
            Select Case sender.Name
                Case "ItemTables"
                    'als StreamTabel wordt toegevoegd of weggenomen:
                    TablesChanged()
                Case "CachedProperties"
                    SetCacheListItems()
                Case "TrackMutations"
                    'Mogelijks cache met timer disablen
                    CheckCacheEnabled()
                Case "Type"
                    CheckType()
                Case "BusinessSolutionGUID"
                    'keep business solution id of BO and stream in sync
                    Properties("Stream_BusinessSolution_Guid").Value = sender.Value
                Case "Stream_BusinessSolution_Guid"
                    'keep business solution id of BO and stream in sync
                    Properties("BusinessSolutionGUID").Value = sender.Value
            End Select
        End Sub

        ''' <summary>
        ''' Only the Databound type shows the storage-cache and properties containers, and every
        ''' other type hides both; with no Host the call has no effect.
        ''' </summary>
        Private Sub CheckType()
            Dim newType As BusinessObjectInfo.ObjectType
            newType = CType(Me.Properties("Type").Value, BusinessObjectInfo.ObjectType)

            If Me.Host IsNot Nothing Then
                Host.TryChangeContainerVisibility("ContainerStorageCache", newType = BusinessObjectInfo.ObjectType.Databound)
                Host.TryChangeContainerVisibility("ContainerProperties", newType = BusinessObjectInfo.ObjectType.Databound)
            End If
        End Sub

        ''' <summary>
        ''' Cache settings are usable only when TrackMutations is above 2. For example, 3 enables
        ''' both inputs, while 2, or a Nothing value that CInt turns into 0, clears CachedProperties
        ''' and CacheFilter and disables their inputs.
        ''' </summary>
        Private Sub CheckCacheEnabled()
            If Me.Host IsNot Nothing Then
                If CInt(Properties("TrackMutations").Value) > 2 Then
                    Host("InputControlCachedProperties").Enabled = True
                    Host("InputControlCacheFilter").Enabled = True
                Else
                    ' Clearing happens only when a Host exists; without one the properties keep
                    ' their values. Values are cleared before the inputs are disabled, so no cache
                    ' setting is left that the user can no longer edit.
                    Properties("CachedProperties").Value = ""
                    Properties("CacheFilter").Value = ""
                    Host("InputControlCachedProperties").Enabled = False
                    Host("InputControlCacheFilter").Enabled = False
                End If
            End If
        End Sub

        ''' <summary>
        ''' Add the standard columns to the DestTable.
        ''' </summary>
        ''' <param name="DestTable"></param>
        ''' <remarks>
        ''' The Constructor AddTableFields MUST add columns that exist in other Constructor, such as EditPropertyItem. Don't skip columns
        ''' or the UpgradeDB04510.vb will wreck your project (not convert it correctly).
        ''' </remarks>
        Private Sub AddStreamTableFields(ByVal DestTable As Table)
            ' let op: vb-versie heeft dezelfde propertynamen uitgeschreven
            DestTable.Columns.Add("SortHint", DataTypeEnum.tString)
            ' The column order here is the order that fresh and normalized calculated-property
            ' tables show, since GetCalculatedPropertiesTable copies into a table built by this
            ' method.
            DestTable.Columns.Add("PropertyName", DataTypeEnum.tString)
            ' Unlike AddTableFields, this layout uses Field and a numeric Datatype instead of
            ' Table and SQLDatatype, and has no RegularExpression, UniqueStatement, AutoNumber or
            ' LookUp columns.
            DestTable.Columns.Add("Field", DataTypeEnum.tString)
            DestTable.Columns.Add("ContentType", DataTypeEnum.tByte)
            DestTable.Columns.Add("Editable", DataTypeEnum.tByte)
            DestTable.Columns.Add("Datatype", DataTypeEnum.tShort)
            DestTable.Columns.Add("Default", DataTypeEnum.tString)
            DestTable.Columns.Add("DBDefault", DataTypeEnum.tString)
            DestTable.Columns.Add("Min", DataTypeEnum.tString)
            DestTable.Columns.Add("Max", DataTypeEnum.tString)
            DestTable.Columns.Add("BrowseGUID", DataTypeEnum.tString)
            DestTable.Columns.Add("ValidationRuleSQL", DataTypeEnum.tString)
            DestTable.Columns.Add("MaxLength", DataTypeEnum.tByte)
            DestTable.Columns.Add("DeleteMethod", DataTypeEnum.tByte)
            DestTable.Columns.Add("Tag1", DataTypeEnum.tString)
            DestTable.Columns.Add("Tag2", DataTypeEnum.tString)
            DestTable.Columns.Add("Tag3", DataTypeEnum.tString)
            DestTable.Columns.Add("Description", DataTypeEnum.tString)
            DestTable.Columns.Add("UpdateParent", DataTypeEnum.tString)
            DestTable.Columns.Add("Read", DataTypeEnum.tString)
            DestTable.Columns.Add("Write", DataTypeEnum.tString)
            DestTable.Columns.Add("ListItems", DataTypeEnum.tByteArray)
            DestTable.Columns.Add("ListStrict", DataTypeEnum.tBoolean)
            DestTable.Columns.Add("TriggerPrecondition", DataTypeEnum.tString)
            DestTable.Columns.Add("TriggerStatement", DataTypeEnum.tString)
            DestTable.Columns.Add("TriggerEveryTime", DataTypeEnum.tByte)
            DestTable.Columns.Add("SynchronizeWithProperty", DataTypeEnum.tString)
            DestTable.Columns.Add("AllowNull", DataTypeEnum.tBoolean)
            DestTable.Columns.Add("RequiresValue", DataTypeEnum.tBoolean)
            DestTable.Columns.Add("RecommendedValue", DataTypeEnum.tBoolean)
            DestTable.Columns.Add("UpdateParentBOProperty", DataTypeEnum.tString)
            DestTable.Columns.Add("UpdateParentUpdateProperty", DataTypeEnum.tString)
            DestTable.Columns.Add("ValidationRuleRecommendedSQL", DataTypeEnum.tString)

            ' A mapped column is appended only when the fixed list lacks it, so a mapped name that
            ' matches a fixed column keeps its fixed type; here a mismatch between the two arrays
            ' surfaces as a plain IndexOutOfRangeException.
            For c As Integer = 0 To EditPropertyItem.MappedProperties.GetUpperBound(0)
                If Not DestTable.Columns(EditPropertyItem.MappedProperties(c)) Then
                    DestTable.Columns.Add(EditPropertyItem.MappedProperties(c), EditPropertyItem.MappedPropertyTypes(c))
                End If
            Next

        End Sub

        ''' <summary>
        ''' Add the standard columns to the DestTable.  This is called several times
        ''' </summary>
        ''' <param name="DestTable"></param>
        ''' <remarks>
        ''' The Constructor AddTableFields MUST add columns that exist in other Constructor, such as EditPropertyItem. Don't skip columns
        ''' or the UpgradeDB04510.vb will wreck your project (not convert it correctly).
        ''' </remarks>
        Private Sub AddTableFields(ByVal DestTable As Table)
            ' let op: vb-versie heeft dezelfde propertynamen uitgeschreven
            DestTable.Columns.Add("SortHint", DataTypeEnum.tString)
            ' Builds the full property-grid layout; GetPropTable calls it only on a newly created
            ' Table and backfills the columns of stored ones separately.
            DestTable.Columns.Add("PropertyName", DataTypeEnum.tString)
            DestTable.Columns.Add("Table", DataTypeEnum.tString)
            'ItemID er uit gehaald -> altijd gereed via export
            DestTable.Columns.Add("ContentType", DataTypeEnum.tByte)
            DestTable.Columns.Add("Editable", DataTypeEnum.tByte)            'added with V3.8
            DestTable.Columns.Add("SQLDatatype", DataTypeEnum.tString)
            DestTable.Columns.Add("Default", DataTypeEnum.tString)
            DestTable.Columns.Add("DBDefault", DataTypeEnum.tString)
            DestTable.Columns.Add("Min", DataTypeEnum.tString)
            DestTable.Columns.Add("Max", DataTypeEnum.tString)
            DestTable.Columns.Add("BrowseGUID", DataTypeEnum.tString)
            DestTable.Columns.Add("ValidationRuleSQL", DataTypeEnum.tString)
            DestTable.Columns.Add("MaxLength", DataTypeEnum.tByte)           'added with V3.9
            DestTable.Columns.Add("AllowNull", DataTypeEnum.tBoolean)        'added with V3.6
            DestTable.Columns.Add("DeleteMethod", DataTypeEnum.tByte)
            DestTable.Columns.Add("Tag1", DataTypeEnum.tString)
            DestTable.Columns.Add("Tag2", DataTypeEnum.tString)
            DestTable.Columns.Add("Tag3", DataTypeEnum.tString)
            DestTable.Columns.Add("Description", DataTypeEnum.tString)
            DestTable.Columns.Add("UpdateParent", DataTypeEnum.tString)
            DestTable.Columns.Add("Read", DataTypeEnum.tString)
            DestTable.Columns.Add("Write", DataTypeEnum.tString)
            DestTable.Columns.Add("ListItems", DataTypeEnum.tByteArray)    'adjusted with V3.7
            DestTable.Columns.Add("ListStrict", DataTypeEnum.tBoolean)
            DestTable.Columns.Add("RegularExpression", DataTypeEnum.tString)
            DestTable.Columns.Add("TriggerPrecondition", DataTypeEnum.tString)
            DestTable.Columns.Add("TriggerStatement", DataTypeEnum.tString)
            DestTable.Columns.Add("TriggerEveryTime", DataTypeEnum.tByte)
            DestTable.Columns.Add("UniqueStatement", DataTypeEnum.tString)
            DestTable.Columns.Add("AutoNumber", DataTypeEnum.tByte)
            DestTable.Columns.Add("AutoNumberKey", DataTypeEnum.tString)
            DestTable.Columns.Add("LookUp", DataTypeEnum.tByte)
            DestTable.Columns.Add("LookUpKey", DataTypeEnum.tString)
            DestTable.Columns.Add("LookUpDestField", DataTypeEnum.tString)
            DestTable.Columns.Add("SynchronizeWithProperty", DataTypeEnum.tString)
            DestTable.Columns.Add("RequiresValue", DataTypeEnum.tBoolean)        'added with V4.4
            DestTable.Columns.Add("RecommendedValue", DataTypeEnum.tBoolean)     'added with V4.4
            ' SQL_Calculation is part of the property layout too, matching the column that
            ' GetCalculatedPropertiesTable adds to calculated tables.
            DestTable.Columns.Add("SQL_Calculation", DataTypeEnum.tString)
            'Stream specific:
            DestTable.Columns.Add("UpdateParentBOProperty", DataTypeEnum.tString)
            DestTable.Columns.Add("UpdateParentUpdateProperty", DataTypeEnum.tString)
            DestTable.Columns.Add("ValidationRuleRecommendedSQL", DataTypeEnum.tString)

            ' The same parallel-array rule applies here: MappedPropertyTypes(c) gives the type of
            ' MappedProperties(c), and only names missing from the fixed list above are added.
            For c As Integer = 0 To EditPropertyItem.MappedProperties.GetUpperBound(0)
                If Not DestTable.Columns(EditPropertyItem.MappedProperties(c)) Then
                    DestTable.Columns.Add(EditPropertyItem.MappedProperties(c), EditPropertyItem.MappedPropertyTypes(c))
                End If
            Next
        End Sub

    End Class

End Namespace
