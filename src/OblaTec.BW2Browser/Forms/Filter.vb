' Edits a single filter definition as a business item, keeping user-facing runtime properties in
' step with the stored filter properties. OnCreate seeds the runtime properties from the stored
' values while m_IgnorePropertyChange is set. OnPropertyChanged then copies later runtime edits
' back into Filter_Resolve_Type and Filter_Expand_Type. OnLayout and OnSyncUIState call
' ShowHideExpandType and UpdateExpandType, which show the expand-type containers only when some
' resolving is on. OnBeforeSave rejects incomplete filters when m_Filters is set, and
' CopyAndEditFilter opens a modal copy with a new code.
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Controls
Imports OblaTec.BW2Browser.Tools

Namespace Forms
Friend Class Filter

    Inherits BusinessItem

#Region "Members"
    ''' <summary>
    ''' Set by the browser that creates or opens this item; when it is Nothing, OnBeforeSave skips
    ''' all its checks.
    ''' </summary>
    Friend m_Filters As Filters                     ' reference to Filters object
    ''' <summary>
    ''' True while OnCreate seeds the runtime properties, so OnPropertyChanged does not write those
    ''' initial values back into the stored properties.
    ''' </summary>
    Private m_IgnorePropertyChange As Boolean = False
#End Region

#Region "Events"
    Protected Overrides Sub OnCreate()
        MyBase.OnCreate()

        Try
            m_IgnorePropertyChange = True
            Me.Properties.Add("Runtime_ResolveValues", BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean, True, Infos.PropertyInfo.ContentType.ctNormal, 0)
            Me.Properties.Add("Runtime_ResolveFilters", BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean, True, Infos.PropertyInfo.ContentType.ctNormal, 0)

            ' init resolve type according resolve booleans
            If (Me.Properties.Exists("Filter_Resolve_Type")) Then
                ' Splits the stored resolve type into the two booleans: All sets both, Values or
                ' Filters sets one, and any other value leaves both False. When
                ' Filter_Resolve_Type is absent, both keep the True they were added with.
                Dim resolveType As Filters.ResolveType = CType(Me.Properties("Filter_Resolve_Type").Value, Filters.ResolveType)
                Me.Properties("Runtime_ResolveValues").Value = (resolveType = Filters.ResolveType.Values OrElse resolveType = Filters.ResolveType.All)
                Me.Properties("Runtime_ResolveFilters").Value = (resolveType = Filters.ResolveType.Filters OrElse resolveType = Filters.ResolveType.All)
            End If

            ' add "ExpandType" property and init listitems (no databinding required)
            Me.Properties.Add("Runtime_ExpandType", BusinessProperty.BusinessPropertyDataTypeEnum.tNone, True, Infos.PropertyInfo.ContentType.ctNormal, 0)
            ' Each ExpandType value is paired with a caption key such as ExpandType_1, and the
            ' list is then attached to Runtime_ExpandType as its choices.
            Dim listItems As New OblaTec.BW2Browser.Tools.ListItems(True)
            listItems.Add(Filters.ExpandType.BusinessObject, "ExpandType_1")
            listItems.Add(Filters.ExpandType.SQL, "ExpandType_2")
            listItems.Add(Filters.ExpandType.Date, "ExpandType_3")
            Me.Properties("Runtime_ExpandType").ListItems = listItems

            ' set expand type
            If (Me.Properties.Exists("Filter_Expand_Type")) Then
                Me.Properties("Runtime_ExpandType").Value = Me.Properties("Filter_Expand_Type").Value
            End If

        Finally
            ' Cleared in Finally so that a failure while seeding does not leave OnPropertyChanged
            ' ignoring every later change.
            m_IgnorePropertyChange = False
        End Try
    End Sub

    ''' <summary>
    ''' Each SQL editor is flagged only when the layout contains it, so forms without one still lay
    ''' out. ShowHideExpandType then applies the initial visibility from the seeded resolve values.
    ''' </summary>
    Protected Overrides Sub OnLayout()
        MyBase.OnLayout()

        ' init SQL property
        If Me.Host.ControlNames.ContainsKey("RTFSQLProperties") Then Me.Host("RTFSQLProperties").ContainsSQL = True
        If Me.Host.ControlNames.ContainsKey("RTFExpandSQL") Then Me.Host("RTFExpandSQL").ContainsSQL = True
        If Me.Host.ControlNames.ContainsKey("RTFBOExpandSQL") Then Me.Host("RTFBOExpandSQL").ContainsSQL = True

        ' show / hide expand type
        ShowHideExpandType()
    End Sub

    ''' <summary>
    ''' Offers the two placeholders used by the default Filter_PropertyExpression text, under a
    ''' Special group.
    ''' </summary>
    Public Overrides Sub OnCollectIntelliSenseItems(ispc As IntelliSensePropertyCollector)
        ispc.AddGroup("Special", "Special", "")
        ispc.Add("PropertyName", "PropertyName", "[{PropertyName}]", "Special")
        ispc.Add("Selected_Item_IDs", "Selected_Item_IDs", "[{Selected_Item_IDs}]", "Special")
    End Sub

    ''' <summary>
    ''' Maps runtime edits onto stored filter properties. The base handler runs for every change,
    ''' including ones made while m_IgnorePropertyChange is set.
    ''' </summary>
    Protected Overrides Sub OnPropertyChanged(ByVal sender As OblaTec.BW2Browser.BusinessObjects.BusinessProperty, ByVal OldValue As Object)
        MyBase.OnPropertyChanged(sender, OldValue)
        If m_IgnorePropertyChange Then Exit Sub

        Select Case sender.Name
            Case "Runtime_ExpandType"
                Me.Properties.Item("Filter_Expand_Type").Value = Me.Properties("Runtime_ExpandType").Value
            Case "Runtime_ResolveValues", "Runtime_ResolveFilters"
                Dim resolveValues As Boolean = CType(Me.Properties("Runtime_ResolveValues").Value, Boolean)
                Dim resolveFilters As Boolean = CType(Me.Properties("Runtime_ResolveFilters").Value, Boolean)

                ' For example, values checked and filters unchecked gives ResolveType.Values, and
                ' both unchecked gives None; this mirrors the split done in OnCreate.
                If (resolveValues AndAlso resolveFilters) Then
                    Me.Properties("Filter_Resolve_Type").Value = Filters.ResolveType.All
                ElseIf (resolveValues) Then
                    Me.Properties("Filter_Resolve_Type").Value = Filters.ResolveType.Values
                ElseIf (resolveFilters) Then
                    Me.Properties("Filter_Resolve_Type").Value = Filters.ResolveType.Filters
                Else
                    Me.Properties("Filter_Resolve_Type").Value = Filters.ResolveType.None
                End If

            Case "Filter_PropertyNames"
                ' when added and not already set, set property expression
                If CStr(OldValue) = "" AndAlso CStr(sender.Value) <> "" AndAlso CStr(Me.Properties("Filter_PropertyExpression").Value) = "" Then
                    Me.Properties("Filter_PropertyExpression").Value = "[{PropertyName}] IN ([{Selected_Item_IDs}])"
                End If

            Case "Filter_Expand_BusinessObject_GUID"
                ' set readonly if group selected as only categories are allowed
                Me.Properties("Filter_Expand_BusinessObject_Restriction").ReadOnly = Me.m_Portal.ConfigurationInfo.BusinessObjectGroupInfos.Exists(CStr(sender.Value))

        End Select
    End Sub

    ''' <summary>
    ''' Only changes to the runtime expand or resolve properties refresh visibility; a Nothing
    ''' reason is ignored.
    ''' </summary>
    Protected Overrides Sub OnSyncUIState(ByVal reason As OblaTec.BW2Browser.BusinessObjects.BusinessProperty)
        MyBase.OnSyncUIState(reason)

        If reason Is Nothing Then Exit Sub
        Select Case reason.Name
            Case "Runtime_ExpandType"
                Me.UpdateExpandType()
            Case "Runtime_ResolveValues", "Runtime_ResolveFilters"
                ShowHideExpandType()
        End Select
    End Sub

    ''' <summary>
    ''' Validation aborts the save by throwing rather than by setting Cancel. A hint balloon appears
    ''' only when its input control exists, but the exception is raised either way.
    ''' </summary>
    Protected Overrides Sub OnBeforeSave(ByRef Cancel As Boolean)
        MyBase.OnBeforeSave(Cancel)

        ' via filter "MyFilters", edit is allowed only
        If m_Filters Is Nothing Then Exit Sub

        ' Check first language caption and expand type is not BO or not caption empty
        If CStr(Me.Properties("Translation_Caption" & Me.Portal.User.CurrentLanguage).Value) = "" Then
            ' An empty caption in the current language is accepted only for BusinessObject
            ' expansion whose GUID resolves to a non-empty medium text in the cache. For example,
            ' an empty GUID leaves cancelled True and blocks the save.
            Dim cancelled As Boolean = True
            If CInt(Me.Properties("Filter_Expand_Type").Value) = Filters.ExpandType.BusinessObject Then
                Dim expandBOGUID As String = CStr(Me.Properties("Filter_Expand_BusinessObject_GUID").Value)
                cancelled = (expandBOGUID = "" OrElse m_Portal.Cache.GetItemTextMedium(m_Portal.GetItemIDbyGUID(expandBOGUID)) = "")
            End If
            If cancelled Then
                If Me.Host.ControlNames.ContainsKey("InputFilterCaption") Then
                    Dim ErrorMessage As String = GetCaptionByKey("BW2FilterCaptionEmpty")
                    Me.Host("InputFilterCaption").BalloonBox(ErrorMessage, GetCaptionByKey("BW2Notification"), "msgbox2", Nothing, Nothing)
                End If
                Throw New Exception("Operation cancelled")
            End If
        End If

        ' Check that TableNames OR PropertyNames ("WHERE") not empty
        If CStr(Me.Properties("Filter_TableNames").Value) = "" AndAlso CStr(Me.Properties("Filter_PropertyNames").Value) = "" Then
            ' A filter needs table names or property names; when both are empty the save is
            ' blocked.
            If Me.Host.ControlNames.ContainsKey("InputTableNameORPropertyName") Then
                Dim errorMsg As String = GetCaptionByKey("BW2FilterTablePropNamesEmpty")
                Me.Host("InputTableNameORPropertyName").BalloonBox(errorMsg, GetCaptionByKey("BW2Notification"), "msgbox2", Nothing, Nothing)
            End If
            Throw New Exception("Operation cancelled")
        End If
    End Sub

#End Region

#Region "Methods"
    ''' <summary>
    '''   Update visible state of expand type related containers.
    ''' </summary>
    Private Sub UpdateExpandType()
        ' At most one detail container is visible, matching the chosen expand type, and all three
        ' hide when ContainerExpandType is hidden. ShowHideExpandType therefore sets that
        ' container before calling here.
        If Host.Container("ContainerExpandType").Visible Then
            Dim ExpandType As Filters.ExpandType = CType(Me.Properties("Runtime_ExpandType").Value, Filters.ExpandType)
            Host.Container("ContainerExpandBO").Visible = (ExpandType = Filters.ExpandType.BusinessObject)
            Host.Container("ContainerExpandSQL").Visible = (ExpandType = Filters.ExpandType.SQL)
            Host.Container("ContainerExpandDate").Visible = (ExpandType = Filters.ExpandType.Date)
        Else
            Host.Container("ContainerExpandBO").Visible = False
            Host.Container("ContainerExpandSQL").Visible = False
            Host.Container("ContainerExpandDate").Visible = False
        End If
    End Sub

    ''' <summary>
    '''   Show or hide the Expand Type toolbar button 
    '''   depending on resolve values and/or resolve filters buttons
    ''' </summary>
    Private Sub ShowHideExpandType()
        ' The container shows when either flag is True; for example, values False and filters True
        ' still shows it.
        Dim resolveValues As Boolean = CType(Me.Properties("Runtime_ResolveValues").Value, Boolean)
        Dim resolveFilters As Boolean = CType(Me.Properties("Runtime_ResolveFilters").Value, Boolean)

        Host.Container("ContainerExpandType").Visible = resolveValues OrElse resolveFilters
        UpdateExpandType()
    End Sub
#End Region

    ''' <summary>
    '''   Copy the current selected filter, assign a new guid as "Translation_Code" and open the item.
    ''' </summary>
    <CallableAction(CallableActionMode.None)>
    Public Sub CopyAndEditFilter()
        ' Declared outside Try so that Finally can close the copy even when creation or the dialog
        ' fails.
        Dim newFilter As BusinessItem = Nothing

        ' A fresh GUID in Translation_Code keeps the copy's code distinct from the original's. The
        ' hourglass ended here is restored in Finally whatever the dialog does.
        Try
            ' we should stop hourglass and wait cursor otherwise system behave a little bad
            Me.Application.EndHourglass()

            ' we make a copy of the current item
            newFilter = Me.CreateItemCopy

            ' then we assign a new code to the copy
            newFilter.Properties("Translation_Code").Value = System.Guid.NewGuid.ToString()

            ' we wait the end of dialog process before continue
            newFilter.ShowDialog()

        Finally
            If Not newFilter Is Nothing Then
                newFilter.Close()
                newFilter = Nothing
            End If

            ' now going back to hourglass mode to finish that function in a safe mode
            Me.Application.Hourglass()
        End Try

    End Sub

End Class
End Namespace
