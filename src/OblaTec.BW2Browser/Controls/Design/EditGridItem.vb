' Defines the designer item for a tree grid. It registers every setting the grid exposes for
' editing and lets the user edit the grid's per-object default values. OnCreate builds the
' property list and the four-column default-values table. The DefVals setter flattens a
' DefaultValues object into that table, and OnLayout binds the table to the TGDefaultValues grid.
' Edits to the Value column flow back into the matching ObjectDefaultValues through the table's
' Changed handler. A row double-click or the EditDefault menu opens a dialog on the same table.
' m_TG must be set before DefVals, because the setter reads the grid's portal to name most
' objects.
Imports System.Windows.Forms
Imports OblaTec.BW2Global
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Controls.Grid
Imports OblaTec.BW2Browser.Forms
Imports OblaTec.BW2Browser.Infos
Imports OblaTec.BW2Browser.Tools
Imports Nortavex
Imports OblaTec.BW2Browser.BusinessObjects.EditItem



Namespace Controls.Design
    Public Class EditGridItem
        Inherits EditControlItem

		''' <summary>
		''' Resolved from the container once per instance when the field is initialised. It is used
		''' only to name the default-values entry whose GUID matches the union key.
		''' </summary>
		Private ReadOnly translationService As ITranslationService = Nortavex.ContainerFactory.GetItem(Of ITranslationService)(Nothing)
        ''' <summary>
        ''' The grid being designed. The DefVals setter, OpenDefault, ConvertAction and
        ''' OnCollectIntelliSenseItems all read its container, and they will fail if it is still
        ''' Nothing when they need it.
        ''' </summary>
        Friend m_TG As TreeGrid
        ''' <summary>
        ''' The default values shown in m_tbDefaultValues. The table's Changed handler writes edited
        ''' values straight back into the ObjectDefaultValues held here, so the table and this
        ''' object stay in step only while both refer to the same data.
        ''' </summary>
        Friend m_DefVals As DefaultValues
#Region "Init"
        ''' <summary>
        ''' Registers every editable setting of the grid in declaration order, attaching a ListItems
        ''' choice list where a setting is an enumerated code. It then adds the EditDefault menu and
        ''' gives the default-values table its columns. It must run before OnLayout, which expects
        ''' both the menu and the table columns to exist.
        ''' </summary>
        Protected Overrides Sub OnCreate()

            Dim BP As BusinessProperties = Me.Properties

            ' Style codes start at 1, not 0: 1 is normal, 2 is hierarchical, 3 is OLAP. Each code
            ' is stored as the property's integer value, and each key is shown in the list.
            Dim l As New ListItems(True)
            l.Add(1, "GridStyleNormal")
            l.Add(2, "GridStyleHierarchical")
            l.Add(3, "GridStyleOLAP")

            BP.Add("Style", BusinessProperty.BusinessPropertyDataTypeEnum.tInteger, True)
            BP.Item("Style").ListItems = l
            BP.Add("SQLStatement", BusinessProperty.BusinessPropertyDataTypeEnum.tString, True)
            BP.Add("SQLWhere", BusinessProperty.BusinessPropertyDataTypeEnum.tString, True)
            BP.Add("SQLGroupBy", BusinessProperty.BusinessPropertyDataTypeEnum.tString, True)
            BP.Add("SQLHaving", BusinessProperty.BusinessPropertyDataTypeEnum.tString, True)
            BP.Add("SQLOrderBy", BusinessProperty.BusinessPropertyDataTypeEnum.tString, True)
            ' Unlike the other settings, this ID property is added with a fixed GUID string and an
            ' empty string rather than a boolean flag. The same GUID reappears as the browse GUID
            ' of FilterBrowseID further down.
            BP.Add("DefaultBusinessObjectID", BusinessProperty.BusinessPropertyDataTypeEnum.tID, "7bab845a-7270-4a6e-8b33-0b16bb2a8482", "")
            BP.Add("OpenBusinessObjectColumn", BusinessProperty.BusinessPropertyDataTypeEnum.tString, False)
            BP.Add("BOIDColumn", BusinessProperty.BusinessPropertyDataTypeEnum.tString, False)

            ' These four column-name settings describe how rows of a hierarchical grid are linked
            ' and ordered.
            BP.Add("HierarchicalParentColumn", BusinessProperty.BusinessPropertyDataTypeEnum.tString, False)
            BP.Add("HierarchicalOrderColumn", BusinessProperty.BusinessPropertyDataTypeEnum.tString, False)
            BP.Add("HierarchicalParentPathColumn", BusinessProperty.BusinessPropertyDataTypeEnum.tString, False)
            BP.Add("HierarchicalRowSelectableColumn", BusinessProperty.BusinessPropertyDataTypeEnum.tString, False)

            BP.Add("DefaultAsRestriction", BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean, True)
            BP.Add("Editable", BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean, True)
            BP.Add("AllowSave", BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean, True)
            BP.Add("WaitForFilter", BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean, True)
            BP.Add("SelectedItemColumn", BusinessProperty.BusinessPropertyDataTypeEnum.tString, True)
            BP.Add("InheritReadOnlyState", BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean, True)
            BP.Add("EventControl", BusinessProperty.BusinessPropertyDataTypeEnum.tNone, True)
            BP.Add("TableFilter", BusinessProperty.BusinessPropertyDataTypeEnum.tString, True)
            BP.Add("StreamPropertyDefinitionSource", BusinessProperty.BusinessPropertyDataTypeEnum.tString, True)
            BP.Add("ShowNotUsedAvailableFields", BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean, True)

            BP.Add("ColumnGuid", BusinessProperty.BusinessPropertyDataTypeEnum.tString, True)

            BP.Add("Alignment", BusinessProperty.BusinessPropertyDataTypeEnum.tInteger, True)
            ' The Alignment choices come from the TextAlignment type rather than from explicit Add
            ' calls, so the list follows whatever that enumeration defines. PictureBehaviour below
            ' is built the same way from TreeGrid.PictureBehaviour.
            BP.Item("Alignment").ListItems = New ListItems(CType(0, TextAlignment), True)

            BP.Add("PictureBehaviour", BusinessProperty.BusinessPropertyDataTypeEnum.tInteger, True)
            BP.Item("PictureBehaviour").ListItems = New ListItems(CType(0, TreeGrid.PictureBehaviour), True)
            BP.Add("Format", BusinessProperty.BusinessPropertyDataTypeEnum.tString, False)
            BP.Add("TranslateFormat", BusinessProperty.BusinessPropertyDataTypeEnum.tString, False)
            BP.Add("Translation", BusinessProperty.BusinessPropertyDataTypeEnum.tString, True)
            BP.Add("GroupCalculateSum", BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean, True)
            BP.Add("GroupCalculateCount", BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean, True)
            BP.Add("GroupCalculateAverage", BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean, True)
            BP.Add("GroupCalculateMax", BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean, True)
            BP.Add("GroupCalculateMin", BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean, True)
            BP.Add("GroupCalculateEmpty", BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean, True)
            BP.Add("Link", BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean, True)

            BP.Add("ColumnReadOnly", BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean, True)

            BP.Add("ConvertRTF", BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean, True)

            ' The sort-type codes are added as Int64 values, whereas the Style list above uses
            ' plain Integer literals. Code 0 is the normal sort, and 1 to 3 force sorting as text,
            ' number or date.
            l = New ListItems(True)
            l.Add(CType(0, Int64), "normal")
            l.Add(CType(1, Int64), "text")
            l.Add(CType(2, Int64), "number")
            l.Add(CType(3, Int64), "date")

            BP.Add("SortAsDatatype", BusinessProperty.BusinessPropertyDataTypeEnum.tInteger, True)
            BP.Item("SortAsDatatype").ListItems = l
            BP.Add("ColumnHidden", BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean, True)
            BP.Add("ColumnVisible", BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean, True)
            BP.Add("ColumnGetData", BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean, True)
            ' ColumnIndent is an integer property, but this two-entry list limits it to 0 (No) or
            ' 1 (Yes).
            l = New ListItems(True)
            l.Add(CType(0, Int64), "No")
            l.Add(CType(1, Int64), "Yes")
            BP.Add("ColumnIndent", BusinessProperty.BusinessPropertyDataTypeEnum.tInteger, True)
            BP.Item("ColumnIndent").ListItems = l

            BP.Add("ColumnCaptionKey", BusinessProperty.BusinessPropertyDataTypeEnum.tString, True)
            BP.Add("FullTranslateStatement", BusinessProperty.BusinessPropertyDataTypeEnum.tString, True)
            BP.Add("TranslationPrefix", BusinessProperty.BusinessPropertyDataTypeEnum.tString, True)
            BP.Add("PictureKey", BusinessProperty.BusinessPropertyDataTypeEnum.tString, True, Infos.PropertyInfo.ContentType.ctPictureName)
            BP.Add("ColumnWidth", BusinessProperty.BusinessPropertyDataTypeEnum.tInteger, True)

            BP.Add("PrefixIconColumn", BusinessProperty.BusinessPropertyDataTypeEnum.tNone, True)
            BP.Add("PostfixColumn", BusinessProperty.BusinessPropertyDataTypeEnum.tNone, True)

            ' The filter's position is stored as two separate integer properties whose keys
            ' contain a dot, not as one point value.
            BP.Add("FilterPosition.X", BusinessProperty.BusinessPropertyDataTypeEnum.tInteger, True)
            BP.Add("FilterPosition.Y", BusinessProperty.BusinessPropertyDataTypeEnum.tInteger, True)
            BP.Add("FilterWidth", BusinessProperty.BusinessPropertyDataTypeEnum.tInteger, True)
            BP.Add("FilterCaptionWidth", BusinessProperty.BusinessPropertyDataTypeEnum.tInteger, True)
            BP.Add("FilterBrowseID", BusinessProperty.BusinessPropertyDataTypeEnum.tID, True)
            ' The filter browse uses the same fixed GUID that DefaultBusinessObjectID received as
            ' its default.
            BP.Item("FilterBrowseID").BrowseGUID = "7bab845a-7270-4a6e-8b33-0b16bb2a8482"
            BP.Add("FilterType", BusinessProperty.BusinessPropertyDataTypeEnum.tNone, True)
            BP.Add("FilterDatatype", BusinessProperty.BusinessPropertyDataTypeEnum.tNone, True)

            ' Filter data type codes run from 1 to 5, mirroring the 1-based Style list.
            l = New ListItems(True)
            l.Add(1, "GridFilterDatatypeText")
            l.Add(2, "GridFilterDatatypeNumber")
            l.Add(3, "GridFilterDatatypeDate")
            l.Add(4, "GridFilterDatatypeDateTime")
            l.Add(5, "GridFilterDatatypeTristate")
            BP.Item("FilterDatatype").ListItems = l

            BP.Add("FilterStatement", BusinessProperty.BusinessPropertyDataTypeEnum.tString, True)
            BP.Add("FilterCaptionKey", BusinessProperty.BusinessPropertyDataTypeEnum.tString, True)

            BP.Add("RuleColumn", BusinessProperty.BusinessPropertyDataTypeEnum.tNone, True)
            ' Rule operator codes run from 0 to 9. Only codes 6 and 7 (between and not between)
            ' name both RuleValue1 and RuleValue2; the others name only RuleValue1.
            l = New ListItems(True)
            l.Add(0, "GridRuleEqualValue1")
            l.Add(1, "GridRuleNotEqualValue1")
            l.Add(2, "GridRuleBiggerThanValue1")
            l.Add(3, "GridRuleSmallerThanValue1")
            l.Add(4, "GridRuleBiggerOrEqualThanValue1")
            l.Add(5, "GridRuleSmallerOrEqualThanValue1")
            l.Add(6, "GridRuleBetweenValue1AndValue2")
            l.Add(7, "GridRuleNotBetweenValue1AndValue2")
            l.Add(8, "GridRuleContainsValue1")
            l.Add(9, "GridRuleDoesNotContainValue1")
            BP.Add("RuleOperator", BusinessProperty.BusinessPropertyDataTypeEnum.tInteger, True)
            BP.Item("RuleOperator").ListItems = l
            BP.Add("RuleValue1", BusinessProperty.BusinessPropertyDataTypeEnum.tString, True)
            BP.Add("RuleValue2", BusinessProperty.BusinessPropertyDataTypeEnum.tString, True)
            BP.Add("RuleColor", BusinessProperty.BusinessPropertyDataTypeEnum.tColor, True)
            BP.Add("RuleBGColor", BusinessProperty.BusinessPropertyDataTypeEnum.tColor, True)
            BP.Add("RuleFrameColor", BusinessProperty.BusinessPropertyDataTypeEnum.tColor, True)
            ' The four font rule flags are booleans with the tri-state content type, unlike the
            ' plain boolean settings elsewhere.
            BP.Add("RuleBold", BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean, True, PropertyInfo.ContentType.ctTriState)
            BP.Add("RuleItalic", BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean, True, PropertyInfo.ContentType.ctTriState)
            BP.Add("RuleUnderline", BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean, True, PropertyInfo.ContentType.ctTriState)
            BP.Add("RuleStrikethru", BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean, True, PropertyInfo.ContentType.ctTriState)
            BP.Add("RuleApplyColumn", BusinessProperty.BusinessPropertyDataTypeEnum.tNone, True)

            BP.Add("ListFilterStatement", BusinessProperty.BusinessPropertyDataTypeEnum.tString, True)
            BP.Add("ListFilterCaptionKey", BusinessProperty.BusinessPropertyDataTypeEnum.tString, True)

            BP.Add("RelativeColumnWidth", BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean, True)

            ' Collapse, behaviour, drawing and line styles below are all 0-based code lists stored
            ' as integer properties.
            l = New ListItems(True)
            l.Add(0, "GridCollapseStyleAllCollapsed")
            l.Add(1, "GridCollapseStyleAllExpanded")
            l.Add(2, "GridCollapseStyleUserSetting")
            BP.Add("CollapseStyle", BusinessProperty.BusinessPropertyDataTypeEnum.tInteger, True)
            BP.Item("CollapseStyle").ListItems = l

            l = New ListItems(True)
            l.Add(0, "GridBehaviourStyleStandard")
            l.Add(1, "GridBehaviourStyleSingleExpanded")
            BP.Add("BehaviourStyle", BusinessProperty.BusinessPropertyDataTypeEnum.tInteger, True)
            BP.Item("BehaviourStyle").ListItems = l

            l = New ListItems(True)
            l.Add(0, "GridDrawingStyleStandard")
            l.Add(1, "GridDrawingStyleOutlook")
            l.Add(2, "GridDrawingStyleOutlookBigIcons")
            l.Add(3, "GridDrawingStyleOutlookAndHierarchy")

            BP.Add("DrawingStyle", BusinessProperty.BusinessPropertyDataTypeEnum.tInteger, True)
            BP.Item("DrawingStyle").ListItems = l

            BP.Add("FixColumns", BusinessProperty.BusinessPropertyDataTypeEnum.tString, True)

            ' For ShowLines, code 0 means no lines and code 3 means both directions, so 1 and 2
            ' are the single-direction cases.
            l = New ListItems(True)
            l.Add(0, "none")
            l.Add(1, "GridShowLinesHorizontal")
            l.Add(2, "GridShowLinesVertical")
            l.Add(3, "GridShowLinesBoth")
            BP.Add("ShowLines", BusinessProperty.BusinessPropertyDataTypeEnum.tInteger, True)
            BP.Item("ShowLines").ListItems = l

            BP.Add("ToolbarVisible", BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean, True)
            BP.Add("GCVisible", BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean, True)
            BP.Add("HeadersVisible", BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean, True)
            BP.Add("MultiSelect", BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean, True)
            BP.Add("DblClickEnabled", BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean, True)

            BP.Add("SaveUserFilters", BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean, True)
            BP.Add("SaveUserSelected", BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean, True)
            BP.Add("MarkItemAsRead", BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean, True)

            BP.Add("ShowItemLocked", BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean, True)
            BP.Add("SaveUserSettings", BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean, True)

            BP.Add("AskForDeletion", BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean, True)
            BP.Add("ClipMeasureToColumn", BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean, True)

            BP.Add("OLAPColsColorOuter", BusinessProperty.BusinessPropertyDataTypeEnum.tColor, True)
            BP.Add("OLAPColsColorInner", BusinessProperty.BusinessPropertyDataTypeEnum.tColor, True)
            BP.Add("OLAPRowsColorOuter", BusinessProperty.BusinessPropertyDataTypeEnum.tColor, True)
            BP.Add("OLAPRowsColorInner", BusinessProperty.BusinessPropertyDataTypeEnum.tColor, True)
            BP.Add("OLAPMixingRatio", BusinessProperty.BusinessPropertyDataTypeEnum.tInteger, True)

            ' The TB settings switch individual toolbar buttons on or off, and the Menu settings
            ' further down do the same for context-menu entries. ConvertAction sets a fixed
            ' combination of them.
            BP.Add("TBShowIndent/Outdent", BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean, True)
            BP.Add("TBShowNew", BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean, True)
            BP.Add("TBShowOpen", BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean, True)
            BP.Add("TBShowRemove", BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean, True)
            BP.Add("TBShowRefresh", BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean, True)
            BP.Add("TBShowSearchText", BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean, True)
            BP.Add("TBShowFilterToolbarEnabled", BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean, True)
            BP.Add("TBShowTopEnabled", BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean, True)
            BP.Add("TBShowGotoFirst", BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean, True)
            BP.Add("TBShowRecordCount", BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean, True)
            BP.Add("TBShowGotoLast", BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean, True)
            BP.Add("TBShowExport", BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean, True)
            BP.Add("TBShowExcelExport", BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean, True)
            BP.Add("TBShowSaveTree", BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean, True)
            BP.Add("TBShowListFilters", BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean, True)
            BP.Add("TBShowInvisibleWhere", BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean, True)

            BP.Add("MenuShowNew", BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean, True)
            BP.Add("MenuShowOpen", BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean, True)
            BP.Add("MenuShowRemove", BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean, True)
            BP.Add("MenuShowRefresh", BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean, True)
            BP.Add("MenuShowGotoFirst", BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean, True)
            BP.Add("MenuShowRecordCount", BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean, True)
            BP.Add("MenuShowGotoLast", BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean, True)
            BP.Add("MenuShowExport", BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean, True)
            BP.Add("MenuShowExcelExport", BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean, True)
            BP.Add("MenuShowCollapseAll", BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean, True)
            BP.Add("MenuShowExpandAll", BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean, True)
            BP.Add("MenuShowSeriesMutation", BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean, True)
            BP.Add("MenuShowListFilters", BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean, True)
            BP.Add("MenuShowInvisibleWhere", BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean, True)
            BP.Add("MenuShowSwitchGC", BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean, True)
            BP.Add("MenuShowSwitchFilters", BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean, True)
            BP.Add("MenuShowAutoSize", BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean, True)
            BP.Add("VariableRowHeight", BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean, True)
            BP.Add("IndentRows", BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean, True)
            BP.Add("FilterKey", BusinessProperty.BusinessPropertyDataTypeEnum.tString, True)
            BP.Add("AdvancedFilterKey", BusinessProperty.BusinessPropertyDataTypeEnum.tString, True)

            BP.Add("RibbonMenuKeys", BusinessProperty.BusinessPropertyDataTypeEnum.tString, True)

            ' OnLayout places this menu on the default-values grid toolbar, and
            ' OnMenuItemClickInternal reacts to its key.
            Me.Menus.Add("EditDefault", "EditDefault", "Edit", "TTTEditDefault")

            ' Change notification is switched on so that user edits to the Value column reach
            ' m_tbDefaultValues_Changed. The four string columns are the same ones the DefVals
            ' setter adds again.
            m_tbDefaultValues.RaiseValueChanged = True
            m_tbDefaultValues.Columns.Add("ObjectName", DataTypeEnum.tString)
            m_tbDefaultValues.Columns.Add("ObjectGUID", DataTypeEnum.tString)
            m_tbDefaultValues.Columns.Add("Name", DataTypeEnum.tString)
            m_tbDefaultValues.Columns.Add("Value", DataTypeEnum.tString)
        End Sub

        ''' <summary>
        ''' Assigning this property rebuilds m_tbDefaultValues with one row per name per object, and
        ''' refreshes the grid if it is already hosted.
        ''' </summary>
        Friend Property DefVals() As DefaultValues
            Get
                Return m_DefVals
            End Get
            Set(ByVal Value As DefaultValues)
                m_DefVals = Value
                ' The table is cleared and the four columns are added as in OnCreate.
                ' Notifications are then held off so the SetValue calls below do not run the
                ' Changed handler and write the values back into the object being read.
                m_tbDefaultValues.Clear()
                m_tbDefaultValues.RaiseValueChanged = False
                m_tbDefaultValues.Columns.Add("ObjectName", DataTypeEnum.tString)
                m_tbDefaultValues.Columns.Add("ObjectGUID", DataTypeEnum.tString)
                m_tbDefaultValues.Columns.Add("Name", DataTypeEnum.tString)
                m_tbDefaultValues.Columns.Add("Value", DataTypeEnum.tString)
                ' r is a running row index across all objects, because rows are appended in
                ' blocks. For example, an object with 2 names fills rows 0 and 1, and a following
                ' object with 3 names fills rows 2 to 4.
                Dim r As Integer = 0
                For Each entry As DictionaryEntry In m_DefVals.m_Objects

                    Dim ODV As ObjectDefaultValues = CType(entry.Value, ObjectDefaultValues)
                    Dim ObjectGUID As String = CType(entry.Key, String)
                    Dim ObjectName As String
                    ' The key is compared with the union key after trimming and without regard to
                    ' case. The union entry is named by translating its GUID as a key. Every other
                    ' object is named from the portal cache via the ID that its GUID maps to,
                    ' which requires m_TG to be set.
                    If String.Equals(ObjectGUID.Trim, m_DefVals.DefaultValuesUnionKey.Trim, StringComparison.InvariantCultureIgnoreCase) Then
                        ObjectName = translationService.GetTranslationByKey(ObjectGUID)
                    Else
                        ObjectName = m_TG.Container.ControlDataProvider.Portal.Cache.GetItemTextMedium(m_TG.Container.ControlDataProvider.Portal.ConfigurationInfo.GetIDFromGUID(ObjectGUID))
                    End If

                    ' Adds one row for each name of this object before the loop fills them. An
                    ' object with no names adds no rows and leaves r unchanged.
                    Me.m_tbDefaultValues.Rows.Add(ODV.m_Names.Count)
                    For Each entry2 As DictionaryEntry In ODV.m_Names
                        Dim Name As String = CType(entry2.Key, String)

                        Me.m_tbDefaultValues.SetValue(r, "ObjectName", ObjectName)
                        Me.m_tbDefaultValues.SetValue(r, "ObjectGUID", ObjectGUID)
                        Me.m_tbDefaultValues.SetValue(r, "Name", Name)
                        ' A name without a stored value shows an empty string. The first edit of
                        ' that row then adds the value in the Changed handler instead of
                        ' overwriting one.
                        If ODV.m_Values.ContainsKey(Name) Then
                            Me.m_tbDefaultValues.SetValue(r, "Value", CType(ODV.m_Values(Name), String))
                        Else
                            Me.m_tbDefaultValues.SetValue(r, "Value", "")
                        End If
                        r += 1
                    Next
                Next

                ' Before the item is hosted there is no TGDefaultValues control to refresh, and
                ' the table alone is rebuilt.
                If Me.Host IsNot Nothing Then
                    CType(Me.Host.Control("TGDefaultValues"), TreeGrid).RefreshData()
                End If


                ' Leaving no current row means the EditDefault menu does nothing until the user
                ' selects a row, because the menu handler requires an index of 0 or more.
                Me.m_tbDefaultValues.CurrentRowIndex = -1
                Me.m_tbDefaultValues.RaiseValueChanged = True
            End Set
        End Property

        ''' <summary>
        ''' Holds the grid being designed. Setting it only stores the reference, so callers must set
        ''' it before assigning DefVals.
        ''' </summary>
        Friend Property TG() As TreeGrid
            Get
                Return m_TG
            End Get
            Set(ByVal Value As TreeGrid)
                m_TG = Value

            End Set
        End Property

        ''' <summary>
        ''' The base layout runs first so the host controls exist. The default-values grid then gets
        ''' a fresh toolbar cell, its InnerTable is set to m_tbDefaultValues, and the EditDefault
        ''' menu is placed in that cell.
        ''' </summary>
        Protected Overrides Sub OnLayout()
            MyBase.OnLayout()
            With CType(Me.Host.Control("TGDefaultValues"), TreeGrid)
                Dim tbc As Integer = .ToolBar.AddCell(False)

                .InnerTable = m_tbDefaultValues
                .ToolBar.Add(Me.Menus("EditDefault"), False, tbc)
            End With
            ' From here on, any runtime error in this method is skipped and the next statement
            ' runs. If one input control is missing, the remaining ContainsSQL assignments still
            ' take place.
            On Error Resume Next

            ' These inputs are flagged as holding SQL text.
            Me.Host.Control("InputFilterStatement").ContainsSQL = True
            Me.Host.Control("InputSQLWhere").ContainsSQL = True
            Me.Host.Control("InputSQLStatement").ContainsSQL = True
            Me.Host.Control("InputSQLHaving").ContainsSQL = True
            Me.Host.Control("InputRuleValue1").ContainsSQL = True

        End Sub

        ''' <summary>
        ''' Declared WithEvents so that m_tbDefaultValues_Changed is attached to its Changed event.
        ''' The same instance is handed to the edit dialog in OpenDefault.
        ''' </summary>
        Private WithEvents m_tbDefaultValues As New OblaTec.BW2Browser.Tools.Table
        Private Sub m_tbDefaultValues_Changed(ByVal RowIndex As Integer, ByVal ColIndex As Integer) Handles m_tbDefaultValues.Changed
            ' Acts only when both indexes are in range and the changed column is Value. Edits to
            ' ObjectName, ObjectGUID or Name, and any out-of-range notification, are ignored.
            If RowIndex >= 0 AndAlso RowIndex <= m_tbDefaultValues.RowCount - 1 AndAlso ColIndex >= 0 AndAlso ColIndex <= m_tbDefaultValues.Columns.Count - 1 AndAlso ColIndex = m_tbDefaultValues.Columns.Column("Value").Index Then
                Dim ObjectGUID As String = CType(m_tbDefaultValues.GetValue(RowIndex, "ObjectGUID"), String)
                Dim Name As String = CType(m_tbDefaultValues.GetValue(RowIndex, "Name"), String)
                Dim Value As String = CType(m_tbDefaultValues.GetValue(RowIndex, "Value"), String)
                ' The row's GUID was taken from the keys of m_DefVals.m_Objects when the table was
                ' filled, so the lookup finds the object the row came from. The value is then
                ' added for a new name or overwritten for an existing one.
                Dim ODV As ObjectDefaultValues = CType(Me.m_DefVals.m_Objects(ObjectGUID), ObjectDefaultValues)
                If Not ODV.m_Values.ContainsKey(Name) Then
                    ODV.m_Values.Add(Name, Value)
                Else
                    ODV.m_Values(Name) = Value
                End If
            End If

        End Sub

        ''' <summary>
        ''' A double-click on a row of TGDefaultValues opens the edit dialog and marks the event
        ''' handled. Events from other controls, or of other types, pass through untouched.
        ''' </summary>
        Protected Overrides Sub OnControlEvent(ByVal sender As OblaTec.BW2Browser.Forms.Control, ByVal e As ControlEventArg)
            If sender.Name = "TGDefaultValues" AndAlso TypeOf e Is TreeGrid.DoubleClickRow Then
                OpenDefault()
                e.Handled = True
            End If

        End Sub
        ''' <summary>
        ''' Opens a modal edit dialog for the default values, sharing m_tbDefaultValues with it, and
        ''' refreshes the grid afterwards. It is reached from a row double-click or from the
        ''' EditDefault menu.
        ''' </summary>
        Private Sub OpenDefault()
            Dim edvItem As BusinessItem

            ' Create a new item (we dont save the data, we only open the business properties edit dialog!!)
            Try
                ' The edit item is created from this fixed GUID. If CreateItem throws, edvItem
                ' stays Nothing, the nested Try swallows whatever Close raises, and the If below
                ' skips the dialog.
                Const EditDefaultValueItemGuid As String = "ae8f924f-210b-4f9d-93a0-6ab03a172df6"
                edvItem = Me.CreateItem(EditDefaultValueItemGuid, False)
            Catch
                Try
                    edvItem.Close()
                Catch
                End Try
            End Try

            If edvItem IsNot Nothing Then
                ' The dialog receives this very table object, so any values it writes land in
                ' m_tbDefaultValues, and through the Changed handler in m_DefVals while
                ' notifications are on.
                CType(edvItem, EditDefaultValueItem).Table = Me.m_tbDefaultValues
                ' The parent object GUID comes from the business object of the designed grid's
                ' container, so m_TG must be set here.
                CType(edvItem, EditDefaultValueItem).ParentObjectGUID = Me.m_TG.Container.BusinessItem.BusinessObject.GUID
                edvItem.ShowDialog()
                ' The grid is refreshed after the modal dialog closes so that it shows the values
                ' the dialog changed.
                If Me.Host IsNot Nothing Then
                    Me.Host.Control("TGDefaultValues").Refresh()
                End If
            End If
        End Sub

        ''' <summary>
        ''' Only the EditDefault key is handled. It opens the dialog only when the current row index
        ''' lies between 0 and RowCount minus 1, so with no row selected (index -1) the click is
        ''' ignored.
        ''' </summary>
        Protected Friend Overrides Sub OnMenuItemClickInternal(ByVal sender As Tools.MenuItem, ByVal Button As System.Windows.Forms.MouseButtons)

            Select Case sender.Key
                Case "EditDefault"
                    If m_tbDefaultValues.CurrentRowIndex >= 0 AndAlso m_tbDefaultValues.CurrentRowIndex < m_tbDefaultValues.RowCount Then
                        OpenDefault()
                    End If
            End Select
        End Sub
#End Region

        ''' <summary>
        ''' Rewrites the designed grid into a fixed materials list. It sets the SQL, renames the
        ''' grid, gives it a new GUID, sets the toolbar and menu flags, and finally restores the
        ''' layout so the grid reflects the new settings.
        ''' </summary>
        <CallableAction(CallableActionMode.None)>
        Public Sub ConvertAction()
            Dim BP As BusinessProperties = Me.Properties

            ' SQLWhere is first set to 0=1 and later overwritten with the group filter, so the
            ' later assignment is the one that remains.
            BP("SQLOrderBy").Value = ""
            BP("SQLWhere").Value = "0=1"
            BP("SQLStatement").Value = "SELECT tbw2ItemsPropertyStreams.*, terpMaterialsCatalogs.* FROM  " &
                "tbw2ItemsPropertyStreams INNER JOIN terpMaterialsCatalogs " &
                "ON ItemPropertyStream_ID = MaterialCatalog_ID"
            ' The bracketed Item_ID placeholder appears inside the stored WHERE text.
            BP("SQLWhere").Value =
                    "MaterialCatalog_MaterialCatalogGroup_ID = [{Item_ID}]"

            Me.TG.Name = "TGMaterials"
            BP("BOIDColumn").Value = "ItemPropertyStream_BOID"

            Me.TG.Page.CaptionKey = "materials"

            ' Called after the rename, so the grid is renamed and also receives a new GUID.
            Me.TG.SetNewGUID()

            BP("TBShowIndent/Outdent").Value = False
            BP("TBShowNew").Value = False
            BP("TBShowOpen").Value = True
            BP("TBShowRemove").Value = False
            BP("TBShowRefresh").Value = False
            BP("TBShowGotoFirst").Value = True

            ' TBShowRecordCount is set to False here and to True further down, so it ends up True.
            BP("TBShowRecordCount").Value = False

            BP("TBShowGotoLast").Value = True

            BP("TBShowSearchText").Value = False

            BP("TBShowFilterToolbarEnabled").Value = False

            BP("TBShowTopEnabled").Value = True

            BP("TBShowExport").Value = False
            BP("TBShowRecordCount").Value = True
            BP("TBShowExcelExport").Value = True
            BP("TBShowSaveTree").Value = False
            BP("TBShowListFilters").Value = False
            BP("TBShowInvisibleWhere").Value = False

            BP("MenuShowNew").Value = False
            BP("MenuShowOpen").Value = False
            BP("MenuShowRemove").Value = False
            BP("MenuShowRefresh").Value = False
            BP("MenuShowGotoFirst").Value = False
            BP("MenuShowRecordCount").Value = False
            BP("MenuShowGotoLast").Value = False
            BP("MenuShowExport").Value = False
            BP("MenuShowExcelExport").Value = False
            BP("MenuShowCollapseAll").Value = False
            BP("MenuShowExpandAll").Value = False
            BP("MenuShowSeriesMutation").Value = False
            BP("MenuShowListFilters").Value = False
            BP("MenuShowInvisibleWhere").Value = False
            BP("MenuShowSwitchGC").Value = False
            BP("MenuShowSwitchFilters").Value = False
            BP("MenuShowAutoSize").Value = False

            ' Runs after every property has been set, so the restored layout sees the final
            ' values.
            Me.TG.RestoreLayout()
        End Sub
        ''' <summary>
        ''' Collects IntelliSense entries for the item's input controls. It first adds the parent
        ''' business item's entries under the "Parent." prefix, then adds entries that depend on
        ''' which input control is asking.
        ''' </summary>
        Public Overrides Sub OnCollectIntelliSenseItems(ByVal ispc As IntelliSensePropertyCollector)
            If Me.m_TG IsNot Nothing Then
                ' The Finally block resets the prefix to an empty string even if the parent's
                ' collector throws, so the entries added below are never prefixed with "Parent.".
                Try
                    ispc.Prefix = "Parent."
                    Me.m_TG.Container.BusinessItem.OnCollectIntelliSenseItems(ispc)
                Finally
                    ispc.Prefix = ""
                End Try
            End If
            ' The filter statement input gets placeholders for the typed filter text, plus
            ' templates that compare a database field with it. For example, the LIKE entry inserts
            ' #DB-Field# LIKE '%[{TEXT}]%'.
            If ispc.Control.Name = "InputFilterStatement" Then
                ispc.AddGroup("Special", "Special", "")
                ispc.Add("FilterText", "FilterText", "[{TEXT}]", "Special")
                ispc.Add("Text-Field = FilterText", "", "#DB-Field#='[{TEXT}]'", "Special")
                ispc.Add("Text-Field LIKE %FilterText%", "", "#DB-Field# LIKE '%[{TEXT}]%'", "Special")
                ispc.Add("Value-Field = FilterText", "", "#DB-Field#=[{VALUE}]", "Special")
            End If
            If ispc.Control.Name = "InputSQLStatement" Then
                ' Looks up the ID of a fixed definition GUID and lists the cached item IDs under
                ' it. Each item's name becomes an entry: a name Sales yields "Cube.Sales", which
                ' inserts [{Cube.Sales}]. With an empty ID array the loop runs zero times, because
                ' the upper bound is -1, and only the ByGuid entry is added.
                Dim CubeDefinitionPropertyStreamID As Int64 = m_Portal.GetItemIDbyGUID("3bee0d0c-a81a-4841-8bd6-7164f808705c")
                Dim CubeItemIDs() As Int64 = m_Portal.Cache.GetCachedIDs(CubeDefinitionPropertyStreamID)
                Dim i As Integer

                For i = 0 To CubeItemIDs.GetUpperBound(0)
                    Dim Name As String = m_Portal.Cache.GetItemText(CubeItemIDs(i), "[{Cube_Name}]")
                    ispc.Add("Cube." & Name, "", "[{Cube." & Name & "}]", "")
                Next
                ispc.Add("Cube.ByGuid(#Item_Guid#)", "", "[{Cube.ByGuid(#Item_Guid#)}]", "")
            End If
            ' Event-control placeholders are offered only when the designed grid reports event
            ' controls.
            If Me.m_TG IsNot Nothing AndAlso Me.m_TG.HasEventControls Then
                ispc.AddGroup("Special", "Special", "")
                ispc.Add("SelectedItemID", "SelectedItemID", "[{EventControl.SelectedItemID}]", "Special")
                ispc.Add("SelectedItemIDs", "SelectedItemIDs", "[{EventControl.SelectedItemIDs}]", "Special")
            End If

        End Sub


    End Class
End Namespace
