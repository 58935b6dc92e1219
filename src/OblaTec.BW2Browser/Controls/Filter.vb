' Business items for editing grid filters. FilterRangeWizard builds one or two range inputs from
' the filter's data type and sends every change to FilterToolbar.SetRangeValues. Filter copies its
' editable Runtime_Type and Runtime_Datatype list properties into the stored GridFilter_Type and
' GridFilter_Datatype values. It shows the browse or range detail page that fits the type, and
' points the caption control at the filter's business solution. Its shared menu hooks add a type
' submenu and property-change actions under the "propertychange" menu, then apply a chosen type by
' opening, saving and closing the item as needed. CompactModeFilter and FilterGrouping narrow the
' type choices and prune or extend that menu.
Imports OblaTec.BW2Browser.Tools
Imports OblaTec.BW2Browser.Forms
Imports OblaTec.BW2Browser.Infos
Imports OblaTec.BW2Browser.Types
Imports OblaTec.BW2Browser.BusinessObjects


Namespace Controls
''' <summary>
''' The value properties exist only after FilterInfo is assigned, so OnPropertyChanged can look up
''' Runtime_Value1 only after that assignment.
''' </summary>
Public Class FilterRangeWizard
    Inherits BusinessItem
    ''' <summary>
    ''' Filter being edited; Nothing until FilterInfo is assigned.
    ''' </summary>
    Dim m_FilterInfo As SimpleSQLFilter

    Protected Overrides Sub OnLayoutComplete()
        MyBase.OnLayoutComplete()
        ' Without a filter there is no caption key to resolve, so the host keeps its current
        ' caption.
        If Not m_FilterInfo Is Nothing Then
            Host.CurrentCaption = GetCaptionByKey(m_FilterInfo.CaptionKey)
        End If
    End Sub

    Protected Overrides Sub OnPropertyChanged(ByVal sender As OblaTec.BW2Browser.BusinessObjects.BusinessProperty, ByVal OldValue As Object)            'implemented virtual function from Base object
        MyBase.OnPropertyChanged(sender, OldValue)
        Select Case sender.Name
            ' Either bound changes the range, so both current values are sent together each time.
            Case "Runtime_Value1", "Runtime_Value2"
                Dim value2 As Object = Nothing
                ' Text filters only get Runtime_Value1, so the upper bound is passed as Nothing;
                ' Date and Number filters have both values.
                If Properties.Exists("Runtime_Value2") Then
                    value2 = Properties("Runtime_Value2").Value
                End If
                ' Runs on every edit; for a Number range 10 to 20 it fires once when 10 is
                ' entered, with whatever Runtime_Value2 holds then, and again when 20 is entered.
                FilterToolbar.SetRangeValues(m_FilterInfo, Properties("Runtime_Value1").Value, value2)
        End Select
    End Sub

    Public Property FilterInfo() As SimpleSQLFilter
        Get
            Return m_FilterInfo
        End Get
        Set(ByVal value As SimpleSQLFilter)
            ' The value must not be Nothing, since its Datatype is read at once below.
            m_FilterInfo = value

            ' Date and Number get a two-value range with matching property types and Text gets a
            ' single string value. Any other datatype adds no properties, so no range edits reach
            ' the toolbar.
            Select Case m_FilterInfo.Datatype
                Case FilterDatatype.Date
                    Me.Properties.Add("Runtime_Value1", BusinessProperty.BusinessPropertyDataTypeEnum.tDate, True, PropertyInfo.ContentType.ctNormal, 0)
                    Me.Properties.Add("Runtime_Value2", BusinessProperty.BusinessPropertyDataTypeEnum.tDate, True, PropertyInfo.ContentType.ctNormal, 0)

                Case FilterDatatype.Number
                    Me.Properties.Add("Runtime_Value1", BusinessProperty.BusinessPropertyDataTypeEnum.tDecimal, True, PropertyInfo.ContentType.ctNormal, 0)
                    Me.Properties.Add("Runtime_Value2", BusinessProperty.BusinessPropertyDataTypeEnum.tDecimal, True, PropertyInfo.ContentType.ctNormal, 0)

                Case FilterDatatype.Text
                    Me.Properties.Add("Runtime_Value1", BusinessProperty.BusinessPropertyDataTypeEnum.tString, True, PropertyInfo.ContentType.ctNormal, 0)
            End Select
        End Set
    End Property
End Class

''' <summary>
''' The stored type and data type are edited through Runtime_ list properties, which
''' OnPropertyChanged copies back into the GridFilter_ properties.
''' </summary>
Public Class Filter
    Inherits BusinessItem

    Protected Overrides Sub OnCreate()
        MyBase.OnCreate()

        ' Type choices are 0 and the powers of two 1 to 16, shown by caption key; the menu actions
        ' in OnAddActionsMenu reuse these keys for 1 to 16 but offer no 0.
        Dim liFilterType = New ListItems(True)
        liFilterType.Add(0, "FilterType_0")
        liFilterType.Add(1, "FilterType_1")
        liFilterType.Add(2, "FilterType_2")
        liFilterType.Add(4, "FilterType_4")
        liFilterType.Add(8, "FilterType_8")
        liFilterType.Add(16, "FilterType_16")

        ' Datatype choices 1 to 3 with their caption keys.
        Dim liDataType = New ListItems(True)
        liDataType.Add(1, "GridFilterDatatypeNumber")
        liDataType.Add(2, "GridFilterDatatypeDate")
        liDataType.Add(3, "GridFilterDatatypeText")

        With Properties.Add("Runtime_Type", BusinessProperty.BusinessPropertyDataTypeEnum.tNone, True, PropertyInfo.ContentType.ctNormal, 0)
            .ListItems = liFilterType
            ' A nonzero ID means an existing item, so the list starts on the stored value; a new
            ' item keeps the list default.
            If ID <> 0 Then .ManagedValue = Properties("GridFilter_Type").Value
        End With
        With Properties.Add("Runtime_Datatype", BusinessProperty.BusinessPropertyDataTypeEnum.tNone, True, PropertyInfo.ContentType.ctNormal, 0)
            .ListItems = liDataType
            If ID <> 0 Then .ManagedValue = Properties("GridFilter_Datatype").Value
        End With
    End Sub

    Protected Overrides Sub OnLayoutComplete()
        MyBase.OnLayoutComplete()

        ' Caption control setup errors are logged and swallowed, so SetFilterDetailVisibility
        ' below still runs.
        Try
            Dim cntrl As Forms.Control = Properties("GridFilter_CaptionKey").FindControl
            If Not cntrl Is Nothing Then
                ' The implicit conversion throws for a control of another type, which lands in the
                ' Catch.
                Dim ctrlCaption As CaptionControl = cntrl
                ctrlCaption.DefaultBusinessSolutionGUID = Properties("GridFilter_BusinessSolution_Guid").Value
                ' We don't want our captionkey genereted from the _GUID of the BusinessSolution. We want an alt key
                ctrlCaption.DefaultType = "Filter"
            End If

        Catch ex As Exception
            Portal.Trace.Log(ex, Me)
        End Try

        ' Called after layout because the detail pages must already exist on the host before their
        ' visibility can be set.
        SetFilterDetailVisibility()
    End Sub

    ''' <summary>
    ''' Shows the browse page for Browse or GroupMembers and the range page only for Range. A page
    ''' missing from the layout is skipped. Reads the stored GridFilter_Type, which
    ''' OnPropertyChanged keeps in step with Runtime_Type.
    ''' </summary>
    Private Sub SetFilterDetailVisibility()
        Dim currentType As FilterType = CType(Properties("GridFilter_Type").Value, FilterType)
        Dim detailPage As Page = Host.Page("ContainerFilterDetails", "PageFilterBrowse")
        If Not (detailPage Is Nothing) Then
            detailPage.Visible = (currentType = FilterType.Browse OrElse currentType = FilterType.GroupMembers)
        End If
        detailPage = Host.Page("ContainerFilterDetails", "PageFilterRange")
        If Not (detailPage Is Nothing) Then
            detailPage.Visible = (currentType = FilterType.Range)
        End If
    End Sub

    Protected Overrides Sub OnPropertyChanged(ByVal sender As BusinessProperty,
                                              ByVal OldValue As Object)
        MyBase.OnPropertyChanged(sender, OldValue)

        ' Stored values follow the list selections from here on; the reverse copy happens only
        ' once, in OnCreate.
        Select Case sender.Name
            Case "Runtime_Type"
                Properties("GridFilter_Type").ManagedValue = sender.Value

            Case "Runtime_Datatype"
                Properties("GridFilter_Datatype").ManagedValue = sender.Value
        End Select
    End Sub

    Protected Overrides Sub OnSyncUIState(ByVal reason As BusinessProperty)
        MyBase.OnSyncUIState(reason)

        If Not (reason Is Nothing) Then
            ' Keys on Runtime_Type, the property the user edits, to refresh which detail page is
            ' shown.
            If reason.Name = "Runtime_Type" Then
                SetFilterDetailVisibility()
            ElseIf reason.Name = "GridFilter_BusinessSolution_Guid" Then
                Try
                    Dim cntrl As Forms.Control = Properties("GridFilter_CaptionKey").FindControl
                    If Not cntrl Is Nothing Then
                        Dim ctrlCaption As CaptionControl = cntrl
                        ctrlCaption.DefaultBusinessSolutionGUID = reason.Value
                        ' We don't want our captionkey genereted from the _GUID of the BusinessSolution. We want an alt key
                        ctrlCaption.DefaultType = "Filter"
                    End If
                Catch ex As Exception
                    Portal.Trace.Log(ex, Me)
                End Try
            End If
        End If
    End Sub

    ''' <summary>
    ''' Adds nothing unless a "propertychange" menu exists. Otherwise it adds a GridFilterType
    ''' submenu holding one action per type 1, 2, 4, 8 and 16, then property-change actions framed
    ''' by separators. Derived classes remove some of these entries by key, so renaming a key here
    ''' must be matched there.
    ''' </summary>
    Public Shared Sub OnAddActionsMenu(ByVal sharedactions As BusinessObjects.SharedActions,
                                       ByVal ItemID As Long,
                                       ByVal boi As BusinessObjectInfo)
        If sharedactions.MenuItem.KeyExists("propertychange") Then
            Dim mnuProperControlDetailProperty As MenuItem =
                    sharedactions.MenuItem.Item("propertychange")
            ' Kept so the five type actions below are nested under it.
            Dim samiFilterType As BusinessObjects.SharedActions.ActionMenuItem = sharedactions.AddSharedActionToMenu(mnuProperControlDetailProperty,
                                                                                                                     "GridFilterType",
                                                                                                                     "GridFilter_Type",
                                                                                                                     "properties",
                                                                                                                     "GridFilter_Type",
                                                                                                                     Nothing,
                                                                                                                     ActionInfo.ActionShowInToolbar.No,
                                                                                                                     ActionInfo.ControlActionAvailability.All)

            ' Each child key ends in the number that OnSharedActionInvoke writes back;
            ' GridFilterType_4 sets GridFilter_Type to 4.
            sharedactions.AddSharedActionToMenu(samiFilterType,
                                                "GridFilterType_1",
                                                "FilterType_1",
                                                "properties",
                                                "",
                                                Nothing,
                                                ActionInfo.ActionShowInToolbar.No,
                                                ActionInfo.ControlActionAvailability.All)

            sharedactions.AddSharedActionToMenu(samiFilterType,
                                                "GridFilterType_2",
                                                "FilterType_2",
                                                "properties",
                                                "",
                                                Nothing,
                                                ActionInfo.ActionShowInToolbar.No,
                                                ActionInfo.ControlActionAvailability.All)

            sharedactions.AddSharedActionToMenu(samiFilterType,
                                                "GridFilterType_4",
                                                "FilterType_4",
                                                "properties",
                                                "",
                                                Nothing,
                                                ActionInfo.ActionShowInToolbar.No,
                                                ActionInfo.ControlActionAvailability.All)

            sharedactions.AddSharedActionToMenu(samiFilterType,
                                                "GridFilterType_8",
                                                "FilterType_8",
                                                "properties",
                                                "",
                                                Nothing,
                                                ActionInfo.ActionShowInToolbar.No,
                                                ActionInfo.ControlActionAvailability.All)

            sharedactions.AddSharedActionToMenu(samiFilterType,
                                                "GridFilterType_16",
                                                "FilterType_16",
                                                "properties",
                                                "",
                                                Nothing,
                                                ActionInfo.ActionShowInToolbar.No,
                                                ActionInfo.ControlActionAvailability.All)

            sharedactions.AddSeparatorToMenu(mnuProperControlDetailProperty)

            sharedactions.AddPropertyChangeActions(mnuProperControlDetailProperty,
                                                   ItemID,
                                                   boi,
                                                   New PropertyChangeActionInfo() {
                                                       New PropertyChangeActionInfo("GridFilter_BusinessSolution_GUID", PropertyChangeActionInfo.ExpansionMode.LoadFromCache, False),
                                                       New PropertyChangeActionInfo("GridFilter_Group_GridFilter_ID", PropertyChangeActionInfo.ExpansionMode.None, False),
                                                       New PropertyChangeActionInfo("GridFilter_User_ID", PropertyChangeActionInfo.ExpansionMode.None, False),
                                                       New PropertyChangeActionInfo(),
                                                       New PropertyChangeActionInfo("GridFilter_Expand", PropertyChangeActionInfo.ExpansionMode.LoadFromCache, False),
                                                       New PropertyChangeActionInfo("GridFilter_Inline", PropertyChangeActionInfo.ExpansionMode.LoadFromCache, False)
                                                   })
            sharedactions.AddSeparatorToMenu(mnuProperControlDetailProperty)
        End If
    End Sub

    ''' <summary>
    ''' Handles the type actions itself and passes every other key to the base class through
    ''' reflection.
    ''' </summary>
    Public Shared Sub OnSharedActionInvoke(ByVal ItemID As Long,
                                           ByVal boi As BusinessObjectInfo,
                                           ByVal ActionMenuItem As SharedActions.ActionMenuItem)
        If ActionMenuItem.Key.StartsWith("GridFilterType_") Then
            Dim bi As BusinessItem = Nothing
            ' True only when this method opened the item itself, so an item the caller already has
            ' open is never closed here.
            Dim mustClose As Boolean = False
            Try
                'check: item open vanuit BusinessObject Settings -> Reeds open? 
                If TypeOf ActionMenuItem.ActionCallerInfo.CallingObject Is BusinessItem Then
                    bi = ActionMenuItem.ActionCallerInfo.CallingObject
                    ' A calling item of another business object cannot be the target, so it is
                    ' dropped and the item is opened instead.
                    If bi.BusinessObject.GUID <> boi.GUID Then
                        bi = Nothing
                    End If
                End If

                ' Also opens the item when the caller has the right business object but a
                ' different ID.
                If bi Is Nothing OrElse ItemID <> bi.ID Then
                    ' open item
                    bi = boi.Portal.OpenItem(ItemID, BusinessItem.OpenStyle.Normal, boi)
                    mustClose = True
                End If

                ' A key with the prefix but no matching case leaves the type unchanged, yet the
                ' item is still saved.
                Select Case ActionMenuItem.Key
                    Case "GridFilterType_1"
                        bi.Properties("GridFilter_Type").ManagedValue = 1

                    Case "GridFilterType_2"
                        bi.Properties("GridFilter_Type").ManagedValue = 2

                    Case "GridFilterType_4"
                        bi.Properties("GridFilter_Type").ManagedValue = 4

                    Case "GridFilterType_8"
                        bi.Properties("GridFilter_Type").ManagedValue = 8

                    Case "GridFilterType_16"
                        bi.Properties("GridFilter_Type").ManagedValue = 16
                End Select

                'save item
                bi.Save()
            Finally
                ' Runs even when setting or saving throws; IsClosed prevents a second close.
                If mustClose AndAlso Not bi Is Nothing AndAlso
                    Not bi.IsClosed Then
                    bi.Close()
                End If
                bi = Nothing
            End Try
        Else
            ReflectionInfo.InvokeBaseClass()
        End If
    End Sub
End Class

''' <summary>
''' Reduced filter editor that offers only types 1 and 8 and hides the expand and inline actions.
''' </summary>
Public Class CompactModeFilter
    Inherits Filter

    ''' <summary>
    ''' Keys of the GridFilter_Expand and GridFilter_Inline entries, built with
    ''' SetPropertyValueMenuKey so they can be found in the menu.
    ''' </summary>
    Private Shared ReadOnly MenuKeysToRemove As String() = {New SetPropertyValueMenuKey("GridFilter_Expand").ToString,
                                                            New SetPropertyValueMenuKey("GridFilter_Inline").ToString}

    ''' <summary>
    ''' Replaces Filter.OnCreate without calling it, so no Runtime_Datatype property is created here
    ''' and the type list has just two entries.
    ''' </summary>
    Protected Overrides Sub OnCreate()
        Dim liFilterType = New ListItems(True)
        liFilterType.Add(1, "FilterType_1")
        liFilterType.Add(8, "FilterType_8")

        With Properties.Add("Runtime_Type", BusinessProperty.BusinessPropertyDataTypeEnum.tNone, True, PropertyInfo.ContentType.ctNormal, 0)
            .ListItems = liFilterType
            If ID <> 0 Then .ManagedValue = Properties("GridFilter_Type").Value
        End With
    End Sub

    ''' <summary>
    ''' Shadows Filter.OnAddActionsMenu and only removes entries. It has effect only on a menu that
    ''' already holds them, and keys not present are skipped.
    ''' </summary>
    Public Overloads Shared Sub OnAddActionsMenu(ByVal sharedactions As BusinessObjects.SharedActions,
                                                 ByVal ItemID As Long,
                                                 ByVal boi As BusinessObjectInfo)
        If sharedactions.MenuItem.KeyExists("propertychange") Then
            Dim mnuProperControlDetailProperty As MenuItem =
                sharedactions.MenuItem.Item("propertychange")
            For Each key As String In MenuKeysToRemove
                If mnuProperControlDetailProperty.KeyExists(key) Then
                    mnuProperControlDetailProperty.Item(key).Remove()
                End If
            Next
        End If
    End Sub
End Class

''' <summary>
''' Grouping filter: drops the type submenu and the user action, and adds a filter group type action
''' instead.
''' </summary>
Public Class FilterGrouping
    Inherits CompactModeFilter

    ''' <summary>
    ''' Top-level key of the type submenu, plus the key of the GridFilter_User_ID action.
    ''' </summary>
    Private Shared ReadOnly MenuKeysToRemove As String() = {"GridFilterType",
                                                            New SetPropertyValueMenuKey("GridFilter_User_ID").ToString}

    Public Overloads Shared Sub OnAddActionsMenu(ByVal sharedactions As BusinessObjects.SharedActions,
                                                 ByVal ItemID As Long,
                                                 ByVal boi As BusinessObjectInfo)
        If sharedactions.MenuItem.KeyExists("propertychange") Then
            Dim mnuProperControlDetailProperty As MenuItem =
                sharedactions.MenuItem.Item("propertychange")
            For Each key As String In MenuKeysToRemove
                If mnuProperControlDetailProperty.KeyExists(key) Then
                    mnuProperControlDetailProperty.Item(key).Remove()
                End If
            Next

            ' Appended after the removals and followed by a separator.
            sharedactions.AddPropertyChangeAction(mnuProperControlDetailProperty,
                                                  ItemID,
                                                  boi,
                                                  New PropertyChangeActionInfo("GridFilter_FilterGroupType_ID", PropertyChangeActionInfo.ExpansionMode.LoadFromCache, False))
            sharedactions.AddSeparatorToMenu(mnuProperControlDetailProperty)
        End If
    End Sub
End Class
End Namespace
