' Prepares a business object definition for editing when its Creating event fires. Legacy browser
' class names are normalized, and lists are filled for the browser class, export style, item
' tables and cached properties. The serialized property, stream property, action, calculated
' property and group tables are loaded, menu commands are registered, and the caption translation
' key is re-pointed to "BusinessObject_" plus the GUID. Saved items are then checked for write
' permission. GetStreamPropTable adds columns to m_tbProperties, and SetCacheListItems reads both
' tables, so the table loaders must run before the cache list is built.
Imports System.Linq
Imports System.Windows.Forms
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Infos
Imports OblaTec.BW2Browser.Infos.BusinessObjectInfo
Imports OblaTec.BW2Browser.Tools
Imports OblaTec.BW2Browser.User
Imports OblaTec.BW2Global
Namespace BusinessObjects
Partial Public Class BusinessObjectBase : Inherits OverridableBusinessItem

    ''' <summary>
    ''' Property definition rows; GetStreamPropTable adds columns to it and SetCacheListItems reads
    ''' its PropertyName column.
    ''' </summary>
    Friend m_tbProperties As Table
    ''' <summary>
    ''' Stream property rows, each with a Field and a PropertyName that SetCacheListItems joins into
    ''' one cache key.
    ''' </summary>
    Friend m_tbStreamProperties As Table
    Friend m_tbCalculatedProperties As Table
    Private m_tbBusinessObjectGroups As Table
    Private m_tbActions As Table
    Private m_ActionsChanged As Boolean = False
    ''' <summary>
    ''' TrackReads value as it stood when the Creating handler ran.
    ''' </summary>
    Private m_TrackReadsOld As Boolean

    Public Sub New()
    End Sub

    ''' <summary>
    ''' Runs the whole preparation in a fixed order. Lists are filled first, then the tables are
    ''' loaded, the cache list is built, the menus are added, the caption key is repaired, and the
    ''' permission check runs last. A failed permission check throws after everything else is set
    ''' up.
    ''' </summary>
    Private Sub HandleCreatingEvent() Handles MyBase.Creating
        'set default value stream_businesssolution_guid same as businesssolutionguid
        If CStr(Properties("Stream_BusinessSolution_Guid").Value) = "" Then Properties("Stream_BusinessSolution_Guid").ManagedValue = Properties("BusinessSolutionGUID").Value

        m_TrackReadsOld = CBool(Properties("TrackReads").Value)
        Dim Li As Tools.ListItems
        Dim i As Integer
        Dim s As String

        s = CStr(Properties("BrowserClass").Value)
        If s <> "" Then
            s = s.ToLower(System.Globalization.CultureInfo.InvariantCulture)
            ' The lowercased name is written through OverrideReadOnly and m_Changed is reset, so
            ' lowercasing alone does not mark the property as changed.
            Properties("BrowserClass").OverrideReadOnly(s)
            Properties("BrowserClass").m_Changed = False
            'from backwards compatibility
            s = Replace(s, "oblatec.systemsolution.", "oblatec.bw2browser.systemsolution.")
            ' Worked example: "oblatec.businesswideweb.browser.x" loses ".businesswideweb." to
            ' give "oblatec.browser.x", and the next step turns that into "oblatec.bw2browser.x".
            s = Replace(s, ".businesswideweb.", ".")
            ' Order matters: a legacy ".browser.design." first becomes ".bw2browser.design." and
            ' then ".bw2browser.controls.design.". For example "oblatec.browser.design.x" becomes
            ' "oblatec.bw2browser.controls.design.x".
            s = Replace(s, ".browser.", ".bw2browser.")
            s = Replace(s, ".bw2browser.design.", ".bw2browser.controls.design.")
            Properties("BrowserClass").OverrideReadOnly(s)
        End If

        Li = New ListItems(False)

        ' For this one stream solution GUID only classes accepted by IsSystemSolutionItem are
        ' offered; for any other value all non-abstract classes are offered, filtered below.
        If CStr(Properties("Stream_BusinessSolution_Guid").Value) = "d09c0f31-f7ca-4d8a-8dbc-a4df3b137ea7" Then
            Dim ss() As String = Application.BusinessItems().GetClassNames(AddressOf Application.BusinessItems().IsSystemSolutionItem)
            For i = 0 To ss.Length - 1
                Li.Add(ss(i), ss(i))
            Next
        Else
            Dim ss() As String = Application.BusinessItems().GetClassNames(AddressOf Application.BusinessItems().IsNonAbstract)
            For i = 0 To ss.Length - 1
                ' Classes under "oblatec.bw2browser." are left out unless they are under its
                ' publicobjects or jobengine namespaces.
                If ss(i).StartsWith("oblatec.bw2browser.", StringComparison.InvariantCultureIgnoreCase) AndAlso Not ss(i).StartsWith("oblatec.bw2browser.publicobjects.", StringComparison.InvariantCultureIgnoreCase) AndAlso Not ss(i).StartsWith("oblatec.bw2browser.jobengine.", StringComparison.InvariantCultureIgnoreCase) Then
                Else
                    Li.Add(ss(i), ss(i))
                End If
            Next
        End If

        ' The empty entry lets BrowserClass be cleared.
        Li.Add("", "")
        Li.Sort()

        ' The list is not strict, so a stored BrowserClass missing from the class list can still
        ' stay.
        Properties("BrowserClass").SetListStrict(False)

        Properties("BrowserClass").ListItems = Li

        ' Configuration info is filled before its table names are read for the ItemTables list.
        Portal.ConfigurationInfo.Fill()


        Dim names() As String = Portal.ConfigurationInfo.GetTableNames()
        Li = New ListItems(names, False)
        Li.Type = ListItems.ListItemsType.MultiSelect
        Li.Sort()
        ' Any exception while building the ExportDataStyle list is swallowed, so creation still
        ' goes on.
        Try
            Dim laLi As New ListItems(True)
            laLi.AddEnum(New ExportDataStyle, "ExportDataStyle_")
            Properties("ExportDataStyle").ListItems = laLi
            Properties("ExportDataStyle").ListStrict = True
            ' With no stored value, 0 is set as both value and original value, so the default does
            ' not count as a change.
            If Properties("ExportDataStyle").Value Is Nothing Then
                Properties("ExportDataStyle").OverrideReadOnly(0)
                Properties("ExportDataStyle").OriginalValue = 0
            End If
        Catch exc As Exception
        End Try
        Properties("ItemTables").ListItems = Li

        ' GetStreamPropTable adds columns to m_tbProperties, so the property table has to be
        ' loaded first.
        GetPropTable()
        GetStreamPropTable()
        GetActionsTable()
        GetCalculatedPropertiesTable()
        GetBusinessObjectGroupsTable()
        ' Needs the property and stream tables already loaded to build the cache field list.
        SetCacheListItems()
        Menus.Add("AddStreamProperty", "AddStreamproperty", "new", "TTTAddStreamProperty")
        Menus.Add("RemoveStreamProperty", "RemoveStreamproperty", "delete", "TTTRemoveStreamProperty")
        Menus.Add("RefreshPropertyTable", "RefreshPropertyTable", "wizard", "TTTRefreshPropertyTable")
        Menus.Add("AddBusinessObjectGroup", "AddBusinessObjectGroup", "new", "TTTAddBusinessObjectGroup")
        Menus.Add("RemoveBusinessObjectGroup", "RemoveBusinessObjectGroup", "delete", "TTTRemoveBusinessObjectGroup")
        Menus.Add("AddAction", "AddAction", "new", "TTTAddAction")
        Menus.Add("RemoveAction", "RemoveAction", "delete", "TTTRemoveAction")
        Menus.Add("CopySelectedActions", "CopyActions", "copy", "")
        Menus.Add("PasteSelectedActions", "paste", "paste", "")
        Menus.Add("CreateActionWizard", "CreateActionWizard", "Wizard", "TTTCreateActionWizard")
        Menus.Add("CreateActionSeparator", "ActionType_" & ActionInfo.ActionType.Separator, "separator", "ActionType_" & ActionInfo.ActionType.Separator)
        Menus.Add("CreateActionStructure", "ActionType_" & ActionInfo.ActionType.MenuStructure, "ActionType_Structure", "ActionType_" & ActionInfo.ActionType.MenuStructure)
        Menus.Add("CreateActionAttachment", "ActionType_" & ActionInfo.ActionType.AddAttachment, "AddAttachment", "ActionType_" & ActionInfo.ActionType.AddAttachment)
        Menus.Add("AddCalculatedProperty", "AddCalculatedProperty", "new", "TTTAddCalculatedProperty")
        Menus.Add("RemoveCalculatedProperty", "RemoveCalculatedProperty", "delete", "TTTRemoveCalculatedProperty")

        ' Only when the global ObjectConverting flag is true are the four cache formats rewritten
        ' with ConvertCacheFormat and LockMethod set to 2.
        If Application.GlobalObjects.Exists("ObjectConverting") AndAlso CBool(Application.GlobalObjects.GetValue("ObjectConverting")) = True Then
            Properties("CacheDefaultFormatLong").Value = ConvertCacheFormat(CStr(Properties("CacheDefaultFormatLong").Value))
            Properties("CacheDefaultFormatMedium").Value = ConvertCacheFormat(CStr(Properties("CacheDefaultFormatMedium").Value))
            Properties("CacheDefaultFormatShort").Value = ConvertCacheFormat(CStr(Properties("CacheDefaultFormatShort").Value))
            Properties("CacheDefaultFormatDropDown").Value = ConvertCacheFormat(CStr(Properties("CacheDefaultFormatDropDown").Value))
            Properties("LockMethod").Value = 2L
        End If

        ' The caption key this object is expected to carry.
        Dim s2 As String = "BusinessObject_" & GUID
        Dim key As TranslationCache.TranslationCacheItem
        Dim Trans As BusinessItem

        ' A translation still found under the old key is moved to s2. It is marked hidden, bound
        ' to this object's GUID, typed "BusinessObject" and saved, and only then is CaptionKey
        ' overwritten.
        If CStr(Properties("CaptionKey").Value) <> s2 Then
            'translation key del wijzigen in de business object zelf geeft ontstaan van vele lost translations, verhelpen
            'Tevens kan evt. een vertaling in een niet actieve taal hier bijgewerkt worden.
            If CStr(Properties("CaptionKey").Value) <> "" Then
                key = Portal.Translation(CStr(Properties("CaptionKey").Value), CStr(Properties("BusinessSolutionGUID").Value))
            End If

            If key.ID <> 0 Then
                Try
                    ' If opening fails the error is swallowed, Trans stays Nothing, and the
                    ' translation update is skipped.
                    Trans = OpenItem(key.ID, OpenStyle.Normal, boi:=Nothing)
                Catch
                End Try
                If Not Trans Is Nothing Then
                    CType(Trans, BusinessObjects.Translation).SetHiddenKey(s2)
                    ' ReadOnly is lifted just for the write and then restored.
                    Trans.Properties("Translation_Hidden").ReadOnly = False
                    Trans.Properties("Translation_Hidden").Value = True
                    Trans.Properties("Translation_Hidden").ReadOnly = True
                    Trans.Properties("Translation_BusinessObject_Guid").ReadOnly = False
                    Trans.Properties("Translation_BusinessObject_Guid").Value = GUID
                    Trans.Properties("Translation_BusinessObject_Guid").ReadOnly = True
                    Trans.Properties("Translation_Type").Value = "BusinessObject"
                    Trans.SaveAndClose()
                End If
            End If

            Properties("CaptionKey").Value = s2
        End If
        Menus.Add("CopyProperties", "Copy", "copy", "TTTCopyProperties")

        ' The check runs only for saved items (ID not 0). An external solution whose owner is not
        ' the current user is refused. In every other case the user must be a solution developer.
        If ID <> 0 Then
            'DONT'Allow SolutionGuid to be changed if not Solutiondeveloper
            'Updated: under some restrictions dso-developer can modify businesssolutionguid
            Dim bok As Boolean = True
            ' A failed solution lookup denies write access.
            Try
                Dim g As String
                g = CStr(Properties("Stream_BusinessSolution_Guid").Value)
                With m_Portal.ConfigurationInfo.BusinessSolutionInfos(g)
                    If .Type = BusinessSolutionInfo.BusinessSolutionType.External AndAlso Not .IsSolutionOwner(Portal.User.GUID) Then
                        bok = False
                    Else
                        If Not Portal.User.IsSolutionDeveloper Then bok = False
                    End If
                End With
            Catch
                bok = False
            End Try
            If Not bok Then Throw New BW2SecurityException("no write permission")
        End If


    End Sub

    ''' <summary>
    ''' Rewrites legacy "[x]" placeholders as "[{x}]". A string that already has "[{" is returned
    ''' unchanged unless it also contains "currentlanguage}]]". Example:
    ''' "[Caption[{CurrentLanguage}]]" becomes "[{Caption[{{CurrentLanguage}]]" after the first
    ''' replace and "[{Caption[{{CurrentLanguage}}]}]" after the second. The third replace then
    ''' gives "[{Caption[{CurrentLanguage}]}]".
    ''' </summary>
    Private Function ConvertCacheFormat(ByVal s As String) As String
        If InStr(s, "[{") > 0 AndAlso InStr(s.ToLower(System.Globalization.CultureInfo.InvariantCulture), "currentlanguage}]]") <= 0 Then
            Return s
        End If
        ' Order matters: brackets are opened before they are closed, so each "]" added in the
        ' first step is never doubled.
        s = Replace(s, "[", "[{")
        s = Replace(s, "]", "}]")
        s = Replace(s, "[{{CurrentLanguage}}]", "[{CurrentLanguage}]")
        Return s
    End Function

    ''' <summary>
    ''' Converts legacy caption storage. It reads the Caption01 to Caption99 properties, clears
    ''' CaptionKey, drops the numbered caption and tooltip columns from the actions table, and runs
    ''' each stored ListItems blob through ConvertListItems.
    ''' </summary>
    Private Sub ConvertCaptions()
        Dim i As Integer
        Dim x As Integer
        Dim s As String
        Dim sa(99) As String

        i = 0
        ' i runs from 0 to 98, so the names tried are "Caption01" to "Caption99"; names that do
        ' not exist are skipped.
        Do
            s = "Caption" & Format(i + 1, "00")
            If Properties.Exists(s) Then
                sa(i) = CStr(Properties(s).Value)
            End If
            i += 1
        Loop While i <= 98

        Properties("CaptionKey").Value = Nothing

        ' Columns(name) returns whether the column exists.
        If m_tbActions.Columns("Caption001") Then
            For x = 0 To m_tbActions.RowCount - 1
                ReDim sa(99)
                Dim tt(99) As String
                i = 0
                Do
                    s = "Caption" & Format(i + 1, "000")
                    sa(i) = CStr(m_tbActions.GetValue(x, s))
                    s = "ToolTipText" & Format(i + 1, "000")
                    tt(i) = CStr(m_tbActions.GetValue(x, s))
                    i += 1
                Loop While i <= 99

            Next x
            ' Deletes 100 column pairs, "Caption001"/"ToolTipText001" up to
            ' "Caption100"/"ToolTipText100".
            For i = 0 To 99
                m_tbActions.Columns.Delete(m_tbActions.Columns.Column("Caption" & Format(i + 1, "000")))
                m_tbActions.Columns.Delete(m_tbActions.Columns.Column("ToolTipText" & Format(i + 1, "000")))
            Next
        End If

        'im the right column exists in the right table loop though all records if the column has contents and then calculate correct listitems stream
        Dim b() As Byte
        Dim Tb As Table

        ' Each non-empty blob is deserialized into a Table, converted, serialized again and
        ' written back to the same row. A value that cannot be cast to bytes counts as empty and
        ' is left alone.
        If m_tbProperties.Columns("ListItems") Then
            For x = 0 To m_tbProperties.RowCount - 1
                Try
                    b = CType(m_tbProperties.GetValue(x, "ListItems"), Byte())
                Catch
                    b = Nothing
                End Try

                If Not b Is Nothing AndAlso b.Length > 0 Then
                    Tb = New Table()
                    Tb.SetBytes(b)
                    Tb = ConvertListItems(Tb)
                    b = Tb.GetBytes()
                    m_tbProperties.SetValue(x, "ListItems", b)
                End If
            Next
        End If

        ' Same conversion as above, for the stream property table.
        If m_tbStreamProperties.Columns("ListItems") Then
            For x = 0 To m_tbStreamProperties.RowCount - 1
                Try
                    b = CType(m_tbStreamProperties.GetValue(x, "ListItems"), Byte())
                Catch
                    b = Nothing
                End Try

                If Not b Is Nothing AndAlso b.Length > 0 Then
                    Tb = New Table()
                    Tb.SetBytes(b)
                    Tb = ConvertListItems(Tb)
                    b = Tb.GetBytes()
                    m_tbStreamProperties.SetValue(x, "ListItems", b)
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Ensures a string CaptionKey column exists. If the legacy "Caption00" column is present, it
    ''' deletes "Caption00" to "Caption98", which is 99 columns. The same table instance is
    ''' returned.
    ''' </summary>
    Private Function ConvertListItems(ByVal tb As Table) As Table
        If Not tb.Columns("CaptionKey") Then tb.Columns.Add("CaptionKey", DataTypeEnum.tString)

        If tb.Columns("Caption00") Then
            Dim i, x As Integer
            Dim sa(99) As String

            For i = 0 To tb.RowCount - 1
                ReDim sa(99)
                For x = 0 To 98
                    sa(x) = CStr(tb.GetValue(i, "Caption" & Format(x, "00")))
                Next
            Next
            For i = 0 To 98
                tb.Columns.Delete(tb.Columns.Column("Caption" & Format(i, "00")))
            Next
        End If

        Return tb
    End Function
    ''' <summary>
    ''' Maps the object type to a filter expression: "" for non-mapped, "BusinessObject_Type = 2"
    ''' for master-mapped, "BusinessObject_Type = 1" for detail-mapped, and Nothing for any other
    ''' value.
    ''' </summary>
    Private Function GetMapToValidationRule() As String
        Dim i As Long
        Dim x As Long

        i = CLng(Properties("BusinessObject_Type").Value)
        x = i
        Select Case x
            Case BusinessObjectType.NonMappedDataObject
                Return ""
            Case BusinessObjectType.MasterMappedDataObject
                Return "BusinessObject_Type = 2"
            Case BusinessObjectType.DetailMappedDataObject
                Return "BusinessObject_Type = 1"
        End Select
        Return Nothing
    End Function

    ''' <summary>
    ''' The groups table comes from the TableContentGroups bytes. When these are Nothing or empty,
    ''' the table starts with just a CG_GUID unique-id column.
    ''' </summary>
    Private Sub GetBusinessObjectGroupsTable()
        Dim b() As Byte

        m_tbBusinessObjectGroups = New Table

        b = CType(Properties("TableContentGroups").Value, Byte())
        If Not b Is Nothing AndAlso b.Length > 0 Then
            m_tbBusinessObjectGroups.SetBytes(b)
            Exit Sub
        End If

        m_tbBusinessObjectGroups.Columns.Add("CG_GUID", DataTypeEnum.tUniqueID)
    End Sub

    ''' <summary>
    ''' Returns Name unchanged if it is unused. Otherwise it appends "_ErrorProperty_" and the first
    ''' free number. Example: if "Color" and "Color_ErrorProperty_1" exist, it returns
    ''' "Color_ErrorProperty_2". Nothing is added to the list here.
    ''' </summary>
    Private Function GetUniqueName(ByVal Li As ListItems, ByVal Name As String) As String
        Dim i As Integer = 1
        Dim _errProperty As String = "_ErrorProperty_"

        If Li.KeyExists(Name) Then
            While Li.KeyExists(Name & _errProperty & i)
                i += 1
            End While
            Return Name & _errProperty & i
        End If
        Return Name
    End Function

    ''' <summary>
    ''' Builds the multi-select list of fields that can be cached: property names, stream
    ''' "Field_PropertyName" keys, and six Item_ system columns. It then drops stored selections
    ''' that are no longer in the list. With no property table, only the "select none" entry is
    ''' offered and the value is cleared.
    ''' </summary>
    Private Sub SetCacheListItems()
        Dim s As String
        Dim i As Integer
        Dim Li As ListItems

        Li = New ListItems(False)
        s = GetCaptionByKey("BW2BrowseSelectNone")
        If m_tbProperties Is Nothing Then
            Li.Add("", s)
            Li.Type = ListItems.ListItemsType.MultiSelect
            Properties("CachedProperties").ListItems = Li
            Properties("CachedProperties").OverrideReadOnly("")
            Exit Sub
        End If

        For i = 0 To m_tbProperties.RowCount - 1
            Dim Name As String = CStr(m_tbProperties.GetValue(i, "PropertyName"))
            ' check if Name already exist
            Name = GetUniqueName(Li, Name)

            AddCacheField(Name, Li)
        Next

        Dim unique As String
        If Not m_tbStreamProperties Is Nothing Then
            For i = 0 To m_tbStreamProperties.RowCount - 1
                ' Example: Field "Data" and PropertyName "Color" give the key "Data_Color".
                unique = CStr(m_tbStreamProperties.GetValue(i, "Field")) & "_"
                unique &= CStr(m_tbStreamProperties.GetValue(i, "PropertyName"))
                ' check if Name already exist
                unique = GetUniqueName(Li, unique)

                AddCacheField(unique, Li)
            Next
        End If
        Li.Add("Item_Guid", "Item_Guid")
        Li.Add("Item_Version", "Item_Version")
        Li.Add("Item_CreationDate", "Item_CreationDate")
        Li.Add("Item_Creation_Session_ID", "Item_Creation_Session_ID")
        Li.Add("Item_MutationDate", "Item_MutationDate")
        Li.Add("Item_Mutation_Session_ID", "Item_Mutation_Session_ID")
        Li.Sort()

        Li.Type = ListItems.ListItemsType.MultiSelect
        Properties("CachedProperties").ListItems = Li

        Dim cachelist As String
        cachelist = ""
        ' Example: a stored value "A;X;B" with X no longer listed becomes "A;B", and "Cached
        ' Property removed: X" goes to the console.
        For Each propname As String In Split(CStr(Properties("CachedProperties").Value), ";")
            If Li.KeyExists(propname) Then
                If cachelist <> "" Then
                    cachelist = cachelist & ";"
                End If
                cachelist = cachelist & propname
            ElseIf propname <> "" Then
                Console.WriteLine("Cached Property removed: " & propname)
            End If
        Next

        ' The pruned list and format checks are written only when the item is not read-only.
        If Not [ReadOnly] Then
            Properties("CachedProperties").OverrideReadOnly(cachelist)
            For Each s In New String() {"Short", "Medium", "Long", "DropDown"}
                Try
                    If Properties.Exists("CacheDefaultFormat" & s) Then
                        ' On success the property is given "" through the default indexer. On a
                        ' BW2DataException it is given the exception's DisplayText.
                        CheckCacheFormat("CacheDefaultFormat" & s, CStr(Properties("CacheDefaultFormat" & s).Value))
                        Me(Properties("CacheDefaultFormat" & s)) = ""
                    End If
                Catch exc As BW2DataException
                    Me(Properties("CacheDefaultFormat" & s)) = exc.DisplayText
                End Try
            Next
        End If
    End Sub

    ''' <summary>
    ''' Adds Fieldname to Li. If its last "_" segment is "caption" or "description" followed by two
    ''' numeric characters, it first adds, once, a key with those two characters replaced by
    ''' "[{CurrentLanguage}]". Example: "Stream_Caption01" adds "Stream_Caption[{CurrentLanguage}]"
    ''' and then "Stream_Caption01".
    ''' </summary>
    Private Sub AddCacheField(ByVal Fieldname As String, ByVal Li As ListItems)
        Dim s As String
        Dim tmps As String
        Dim a() As String

        'test if the last item after a "_" is a caption . caption(nn) if it is then replace this item by "caption[{CurrentLanguage}]"

        s = Fieldname
        a = Split(s, "_")
        s = a(a.GetUpperBound(0)).ToLower(System.Globalization.CultureInfo.InvariantCulture)

        ' Length 13 means "description" plus exactly two characters; the caption check below uses
        ' 9 for "caption" plus two.
        If s.StartsWith("description") AndAlso s.Length = 13 Then
            tmps = s.Substring(11)
            If IsNumeric(tmps) Then
                tmps = Fieldname.Substring(0, Fieldname.Length - 2) & "[{CurrentLanguage}]"
                If Not Li.KeyExists(tmps) Then
                    Li.Add(tmps, tmps)
                End If
            End If
            Li.Add(Fieldname, Fieldname)
            Exit Sub
        ElseIf s.StartsWith("caption") AndAlso s.Length = 9 Then
            tmps = s.Substring(7)
            If IsNumeric(tmps) Then
                tmps = Fieldname.Substring(0, Fieldname.Length - 2) & "[{CurrentLanguage}]"
                If Not Li.KeyExists(tmps) Then
                    Li.Add(tmps, tmps)
                End If
            End If
            Li.Add(Fieldname, Fieldname)
            Exit Sub
        End If

        'add non strange field
        Li.Add(Fieldname, Fieldname)
    End Sub

    ''' <summary>
    ''' Ensures a PropertyName column exists, plus a Field column when PropName is "stream", so
    ''' later reads by these names find a column. If any column had to be added, the object's GUID
    ''' is written to the trace log.
    ''' </summary>
    Private Sub CheckInvalid(ByVal tb As Table, ByVal PropName As String)
        Dim rep As Boolean = False

        If PropName = "stream" Then
            If Not tb.Columns("Field") Then
                tb.Columns.Add("Field", DataTypeEnum.tString)
                rep = True
            End If
        End If
        If Not tb.Columns("PropertyName") Then
            tb.Columns.Add("PropertyName", DataTypeEnum.tString)
            rep = True
        End If

        If rep Then
            Portal.Trace.Log("Invalid BO: '" & m_GUID & "' " & PropName & " properties error.", Me)
        End If
    End Sub

    ''' <summary>
    ''' Loads stream properties from the TableStreamProperties bytes and adds any missing DBDefault
    ''' and SynchronizeWithProperty columns. When there are no bytes, it starts a fresh table
    ''' through AddStreamTableFields.
    ''' </summary>
    Private Sub GetStreamPropTable()
        Dim b() As Byte
        Dim Tb As Table

        If Not (Properties("TableStreamProperties").Value Is Nothing) Then
            b = CType(Properties("TableStreamProperties").Value, Byte())
            Tb = New Table
            Tb.SetBytes(b)
            If Not Tb.Columns("DBDefault") Then
                Tb.Columns.Add("DBDefault", DataTypeEnum.tString)
            End If
            If Not Tb.Columns("SynchronizeWithProperty") Then
                Tb.Columns.Add("SynchronizeWithProperty", DataTypeEnum.tString)
            End If
        End If
        If Not Tb Is Nothing Then
            CheckInvalid(Tb, "stream")
        End If

        If Tb Is Nothing Then
            m_tbStreamProperties = New Table
            AddStreamTableFields(m_tbStreamProperties)
        Else
            m_tbStreamProperties = Tb
        End If

        ' From here m_tbProperties is used directly, so it must already be loaded. Missing
        ' ContentType, MaxLength, DeleteMethod and Editable columns are added as byte columns.
        If Not m_tbProperties.Columns("ContentType") Then
            m_tbProperties.Columns.Add("ContentType", DataTypeEnum.tByte)
        End If

        If Not m_tbProperties.Columns("MaxLength") Then
            m_tbProperties.Columns.Add("MaxLength", DataTypeEnum.tByte)
        End If

        If Not m_tbProperties.Columns("DeleteMethod") Then
            m_tbProperties.Columns.Add("DeleteMethod", DataTypeEnum.tByte)
        End If

        If Not m_tbProperties.Columns("Editable") Then
            m_tbProperties.Columns.Add("Editable", DataTypeEnum.tByte)
        End If
    End Sub

End Class

End Namespace
