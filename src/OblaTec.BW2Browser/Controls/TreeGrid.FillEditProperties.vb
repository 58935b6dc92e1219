' Loads the tree grid's current settings into its property editor. OnFillEditProperties copies
' grid fields into the edit item's named BusinessProperties. It also fills column and field choice
' lists and shows or hides host input controls by grid style. On the filter and rule pages it
' selects an entry and formats it through SetFormatFilterControl and SetFormatRule. The edit item
' and the filter and rule list controls are kept in m_EditItem, m_ListFilterControls and
' m_ListRules, and those calls read them. m_IgnorePropertyChange and m_SettingTableFilters are
' raised only around specific assignments and cleared right after.
Imports TooltipComponent
Imports System.Drawing.Drawing2D
Imports OblaTec.BW2Browser.Tools
Imports OblaTec.BW2Browser.Controls.Grid
Imports System.Text
Imports OblaTec.BW2Browser.BusinessObjects
Imports Nortavex.Shared
Imports OblaTec.BW2Browser.Controls.Grid.Validation
Imports OblaTec.BW2Browser.Controls.Grid.Filters
Imports OblaTec.BW2Browser.Controls.Design
Imports OblaTec.BW2Browser.Forms
Imports OblaTec.BW2Browser.Controls.Grid.TGRules

Namespace Controls
Partial Public Class TreeGrid

    Inherits Forms.Control
    Implements Forms.IScrollable, IFilterable, Infos.IUpdatableGridInfo

#Region "Edit Properties"



    ''' <summary>
    ''' EditItem must be an EditGridItem, because the casts below throw otherwise. Optional
    ''' properties are guarded with Exists, but required ones such as Style or SQLWhere are indexed
    ''' directly.
    ''' </summary>
    Protected Overrides Sub OnFillEditProperties(ByRef EditItem As BusinessItem)

        Dim mp As BusinessObjects.BusinessProperties

        MakeToolbarsVisible()
        ' The later SetFormatFilterControl and SetFormatRule calls are passed m_EditItem, so it
        ' must be stored before them.
        m_EditItem = EditItem
        CType(EditItem, EditGridItem).m_TG = Me

        mp = EditItem.Properties


        mp("Style").Value = Style
        mp("WaitForFilter").Value = m_WaitForFilter

        mp("SQLStatement").Value = m_SQL

        mp("SQLWhere").ReadOnly = False
        mp("SQLWhere").Value = m_SQLWhere

        mp("DefaultBusinessObjectID").Value = DefaultBusinessObjectGUID

        ' Raised only while the column lists are replaced. It is cleared again before any column
        ' property values are written.
        m_IgnorePropertyChange = True
        Dim LI As ListItems = GetColumnsListItems(0)
        mp("OpenBusinessObjectColumn").ListItems = LI
        ' Each property gets its own clone, so the three column pickers do not share one ListItems
        ' instance.
        mp("BOIDColumn").ListItems = CType(LI.Clone(), ListItems)
        mp("HierarchicalParentColumn").ListItems = CType(LI.Clone(), ListItems)
        ' Optional hierarchical properties are only filled when the editor defines them.
        If mp.Exists("HierarchicalOrderColumn") Then
            mp("HierarchicalOrderColumn").ListItems = GetColumnsListItems(1)
        End If
        If mp.Exists("HierarchicalParentPathColumn") Then
            mp("HierarchicalParentPathColumn").ListItems = GetColumnsListItems(3)
        End If
        If mp.Exists("HierarchicalRowSelectableColumn") Then
            mp("HierarchicalRowSelectableColumn").ListItems = GetColumnsListItems(2)
        End If

        m_IgnorePropertyChange = False

        mp("OpenBusinessObjectColumn").Value = m_IDColumn
        mp("BOIDColumn").Value = BOIDColumn
        mp("HierarchicalParentColumn").Value = m_HierarchicalParentColumn
        If (EditItem.Host.ControlNames.ContainsKey("InputHierarchicalParentColumn")) Then
            EditItem.Host.ControlNames("InputHierarchicalParentColumn").Visible = (Me.m_Style = StyleTypes.Hierarchical)
        End If

        If mp.Exists("HierarchicalOrderColumn") Then
            mp("HierarchicalOrderColumn").ReadOnly = False
            mp("HierarchicalOrderColumn").Value = m_HierarchicalLocalOrderColumn
            ' The order column is made writable just long enough to store its value. It then stays
            ' read-only while no parent column is chosen.
            mp("HierarchicalOrderColumn").ReadOnly = (m_HierarchicalParentColumn = "")
        End If
        If (EditItem.Host.ControlNames.ContainsKey("InputHierarchicalOrderColumn")) Then
            EditItem.Host.ControlNames("InputHierarchicalOrderColumn").Visible = (Me.m_Style = StyleTypes.Hierarchical)
        End If

        If mp.Exists("HierarchicalParentPathColumn") Then
            mp("HierarchicalParentPathColumn").ReadOnly = False
            mp("HierarchicalParentPathColumn").Value = m_HierarchicalParentPathColumn
            ' The parent path needs both a parent and an order column. For example, parent "P"
            ' with order "" leaves it read-only.
            mp("HierarchicalParentPathColumn").ReadOnly = (m_HierarchicalParentColumn = "" OrElse m_HierarchicalLocalOrderColumn = "")
        End If
        If (EditItem.Host.ControlNames.ContainsKey("InputHierarchicalParentPathColumn")) Then
            EditItem.Host.ControlNames("InputHierarchicalParentPathColumn").Visible = (Me.m_Style = StyleTypes.Hierarchical)
        End If

        If mp.Exists("HierarchicalRowSelectableColumn") Then
            mp("HierarchicalRowSelectableColumn").Value = m_HierarchicalRowSelectableColumn
        End If
        If (EditItem.Host.ControlNames.ContainsKey("InputHierarchicalRowSelectableColumn")) Then
            EditItem.Host.ControlNames("InputHierarchicalRowSelectableColumn").Visible = (Me.m_Style = StyleTypes.Hierarchical)
        End If
        mp("DefaultAsRestriction").ReadOnly = False
        mp("DefaultAsRestriction").Value = DefaultAsRestriction

        ' Editable can be defined as a boolean or as a number. As a boolean it is True only for
        ' ClickEdit; otherwise it carries the full EditStyleTypes value.
        If mp("Editable").DataType = BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean Then
            mp("Editable").Value = (m_EditStyle = EditStyleTypes.ClickEdit)
        Else
            mp("Editable").Value = CInt(m_EditStyle)
        End If
        ' With NoEdit the per-column read-only input is disabled. It is not re-enabled here for
        ' other styles.
        If (m_EditStyle = EditStyleTypes.NoEdit) Then

            EditItem.Host("InputColumnReadOnly").Enabled = False
        End If
        ' Making all columns editable is only offered once a business object ID column is set.
        EditItem.Host("InputAllEditable").Enabled = (m_BOIDColumn <> "")

        UpdatePropertyHierarchicalAllowSave(EditItem)

        mp("SQLOrderBy").Value = m_SQLOrderBy
        mp("SQLGroupBy").Value = m_SQLGroupBy
        mp("SQLHaving").Value = m_SQLHaving

        ' Flag held only while TableFilter receives the serialized filter layout.
        m_SettingTableFilters = True
        mp("TableFilter").Value = m_FilterLayout.GetString()
        m_SettingTableFilters = False
        mp("SelectedItemColumn").Value = Me.SelectedItemIDColumn

        mp("InheritReadOnlyState").Value = m_UseParentReadOnlyStateByLayout


        ' Candidate event controls are top-level host controls, meaning they have no parent
        ' control. The grid itself is excluded, and duplicate GUIDs are skipped.
        Dim c As Forms.Control() = Container.Host.GetControls()
        Dim LI2 As New ListItems(False)
        LI2.Type = ListItems.ListItemsType.MultiSelect
        For i As Integer = 0 To c.GetUpperBound(0)
            If c(i).ParentControl Is Nothing AndAlso Not Object.ReferenceEquals(c(i), Me) AndAlso LI2.KeyExists(c(i).GUID) = False Then
                LI2.Add(c(i).GUID, c(i).Name)
            End If
        Next
        ' Sorting is skipped when there is zero or one entry.
        If LI2.Count > 1 Then
            LI2.Sort()
        End If

        ' Current event controls are joined by GUID with semicolons, for example two controls give
        ' "g1;g2". An empty array gives "".
        Dim sRes As String = ""
        For i As Integer = 0 To m_EventControls.GetUpperBound(0)
            If sRes <> "" Then
                sRes &= ";"
            End If
            sRes &= m_EventControls(i).GUID
        Next

        mp("EventControl").ListItems = LI2
        ' The value is written through OverrideReadOnly before ReadOnly is set. The property
        ' becomes read-only when there are no candidate controls.
        mp("EventControl").OverrideReadOnly(sRes)
        mp("EventControl").ReadOnly = (LI2.Count <= 0)

        'Manage the Stream property definition source combo
        Dim items As New ListItems(False)
        Dim arrNames As String() = Container.BusinessItem.Properties.GetNames()
        For i As Integer = 0 To arrNames.GetUpperBound(0)
            ' Each container property name becomes a key of the form "[{Name}]" and is displayed
            ' as the plain name.
            items.Add("[{" & arrNames(i) & "}]", arrNames(i))
        Next
        If items.Count > 1 Then
            items.Sort()
        End If
        mp("StreamPropertyDefinitionSource").Value = StreamPropertyDefinitionSource
        mp("StreamPropertyDefinitionSource").ListItems = items

        'Manage the not used available fields in Header Formating tab
        mp("ShowNotUsedAvailableFields").Value = m_ShowNotUsedAvailableFields

        ' The flag decides which fields the available-fields list is built from.
        If m_ShowNotUsedAvailableFields Then
            CType(EditItem.Host("ListFields"), Tools.List).Value = GetFieldsListItems(True)
        Else
            CType(EditItem.Host("ListFields"), Tools.List).Value = GetFieldsListItems(False)
        End If

        Dim UsedListItems As ListItems = GetUsedFieldsListItems()
        UsedListItems.Type = ListItems.ListItemsType.MultiSelect
        CType(EditItem.Host("ListAddedFields"), Tools.List).Value = UsedListItems

        ' SetFormatHeader is called with Nothing for the header item before the headers list is
        ' filled.
        SetFormatHeader(Nothing, EditItem)
        CType(EditItem.Host("ListHeaders"), Tools.List).Value = GetUsedFieldsListItems()

        '   Filter Layout property page
        '----------------------------------------------------------------------------------
        CType(EditItem.Host("ListControls"), Tools.List).Value = GetFiltersListItems()
        ' The reference is kept so other code can reach the filter list's abf items.
        m_ListFilterControls = CType(EditItem.Host("ListControls"), Tools.List)

        Dim SI As Tools.ListItem = m_ListFilterControls.abf.SelectedItem

        ' When nothing is selected, the first filter control is selected and formatted. An empty
        ' list formats the page with Nothing so it shows no filter.
        If SI Is Nothing Then
            If m_ListFilterControls.abf.Count > 0 Then
                m_ListFilterControls.abf.Item(0).Selected() = True
                Dim FC As FilterControl = m_ListFilterControls.abf.Item(0).Key
                SetFormatFilterControl(FC, m_EditItem, True)
            Else
                SetFormatFilterControl(Nothing, m_EditItem, True)
            End If
        Else
            SetFormatFilterControl(SI.Key, m_EditItem, True)
        End If
        ' The list is reassigned so the control reflects the selection made above.
        CType(EditItem.Host("ListControls"), Tools.List).Value = m_ListFilterControls.abf


        '   Rules Layout property page
        '----------------------------------------------------------------------------------

        CType(EditItem.Host("ListRules"), Tools.List).Value = GetRulesListItems(Nothing)
        ' The rules page follows the same pattern as the filter page: keep the list, then pick and
        ' format a rule.
        m_ListRules = CType(EditItem.Host("ListRules"), Tools.List)

        Dim Rule As Tools.ListItem = m_ListRules.abf.SelectedItem
        ' When no rule is selected, the first one is selected. With no rules at all, the page is
        ' formatted with Nothing.
        If Rule Is Nothing Then
            If m_ListRules.abf.Count > 0 Then
                m_ListRules.abf.Item(0).Selected() = True
                Dim RL As TGRule = CType(m_ListRules.abf.Item(0).Key, TGRule)
                SetFormatRule(RL, m_EditItem, True)
            Else
                SetFormatRule(Nothing, m_EditItem, True)
            End If
        Else
            SetFormatRule(CType(Rule.Key, TGRule), m_EditItem, True)
        End If
        ' The list is reassigned so the control shows the rule selection made above.
        CType(EditItem.Host("ListRules"), Tools.List).Value = m_ListRules.abf


        mp("RelativeColumnWidth").Value = AutosizeColumns

        mp("CollapseStyle").Value = CInt(CollapseStyle)
        mp("BehaviourStyle").Value = CInt(BehaviourStyle)
        mp("DrawingStyle").Value = CInt(DrawingStyle)
        mp("FixColumns").Value = FixColumns

        mp("ShowLines").Value = ShowLines
        mp("ToolbarVisible").Value = ToolbarVisible

        ' Made writable so the value can be stored. It is locked again for any style other than
        ' Normal.
        mp("GCVisible").ReadOnly = False
        mp("GCVisible").Value = RowGCVisible
        If m_Style <> StyleTypes.Normal Then
            mp("GCVisible").ReadOnly = True
        End If
        mp("HeadersVisible").Value = HeadersVisible
        mp("MultiSelect").Value = MultiSelect
        mp("DblClickEnabled").Value = m_DblClickEnabled
        mp("SaveUserFilters").Value = IsSaveUserFilters
        mp("SaveUserSelected").Value = IsSaveUserSelection
        If mp.Exists("MarkItemAsRead") Then
            mp("MarkItemAsRead").Value = m_MarkItemAsRead
        End If
        If mp.Exists("ShowItemLocked") Then
            mp("ShowItemLocked").Value = m_ShowItemLocked
        End If
        If mp.Exists("SaveUserSettings") Then
            mp("SaveUserSettings").Value = m_SaveUserSettings
        End If
        If mp.Exists("AskForDeletion") Then
            mp("AskForDeletion").Value = m_AskForDeletion
        End If
        If mp.Exists("ClipMeasureToColumn") Then
            mp("ClipMeasureToColumn").Value = m_ClipMeasureToColumn
        End If

        ' The OLAP preferences container is shown only for the OLAP style and hidden otherwise.
        ' The OLAP colour and mixing values are loaded only in the OLAP case.
        If Me.m_Style = StyleTypes.OLAP Then
            If EditItem.Host.ControlNames.ContainsKey("ContainerOLAPPreferences") Then
                CType(EditItem.Host.ControlContainer("ContainerOLAPPreferences"), Forms.Container).Visible = True
            End If

            If mp.Exists("OLAPColsColorOuter") Then
                mp("OLAPColsColorOuter").Value = m_OLAPColsColorOuter
            End If

            If mp.Exists("OLAPColsColorInner") Then
                mp("OLAPColsColorInner").Value = m_OLAPColsColorInner
            End If

            If mp.Exists("OLAPRowsColorOuter") Then
                mp("OLAPRowsColorOuter").Value = m_OLAPRowsColorOuter
            End If

            If mp.Exists("OLAPRowsColorInner") Then
                mp("OLAPRowsColorInner").Value = m_OLAPRowsColorInner
            End If

            If mp.Exists("OLAPMixingRatio") Then
                ' Stored as an integer, so any fractional part of the mixing ratio is rounded by
                ' CInt.
                mp("OLAPMixingRatio").Value = CInt(m_OLAPMixingRatio)
            End If
        Else
            If EditItem.Host.ControlNames.ContainsKey("ContainerOLAPPreferences") Then
                CType(EditItem.Host.ControlContainer("ContainerOLAPPreferences"), Forms.Container).Visible = False
            End If
        End If

        ' Toolbar and context-menu checkboxes are found by name prefix. Substring(6) strips
        ' "TBShow" and Substring(8) strips "MenuShow". For example, "TBShowPrint" is checked when
        ' m_TB_AddedItems contains "Print".
        For Each kvp As DictionaryEntry In EditItem.Properties
            Dim Pro As BusinessProperty
            Pro = CType(kvp.Value, BusinessProperty)
            If Pro.Name.StartsWith("TBShow") Then
                Pro.Value = m_TB_AddedItems.Contains(Pro.Name.Substring(6))
            ElseIf Pro.Name.StartsWith("MenuShow") Then
                Pro.Value = m_ContextMenu_AddedItems.Contains(Pro.Name.Substring(8))
            End If
        Next

        ' Called after the toolbar and menu flags are loaded.
        UpdatePropertyIndentOutdent(EditItem)
        ' Assigns the grid's own default values object to the edit item.
        CType(EditItem, EditGridItem).DefVals = m_DefaultValues

        CType(EditItem, EditGridItem).TG = Me
        mp("IndentRows").Value = IndentRows
        mp("FilterKey").Value = m_FilterKey
        mp("AdvancedFilterKey").Value = m_AdvancedFilterKey
        mp("RibbonMenuKeys").Value = m_RibbonMenuKeys
        ' Releases the local reference to the property collection.
        mp = Nothing

    End Sub

#End Region

End Class
End Namespace
