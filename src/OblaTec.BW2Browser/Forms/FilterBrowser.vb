' Browses the saved filters of the filterable control held in m_Control and applies or edits them.
' MyFilters shows the control's filter list in a tree grid, turns the picked rows into a filter
' key string and adds it to the control's Filters. It also opens AllFilters, which creates and
' opens Filter items, hands them the same Filters object and limits delete and open by owner and
' role. Both forms ignore control events until m_Control is set.
Namespace Forms
Friend MustInherit Class FilterBrowser

    Inherits OblaTec.BW2Browser.BusinessObjects.BusinessItem

#Region "Members"
    ''' <summary>
    ''' The control whose filters are browsed; its creator assigns it, as ShowAllFilterBrowser does
    ''' for AllFilters.
    ''' </summary>
    Friend m_Control As OblaTec.BW2Browser.Forms.Control
#End Region

#Region "Methods"
    ''' <summary>
    ''' Reads m_Control and casts it to IFilterableControl to return its Filters. For any other
    ''' control, or Nothing, the uninitialised local yields Nothing, which each caller checks.
    ''' </summary>
    Protected Function GetFilters(ByVal Control As OblaTec.BW2Browser.Forms.Control) As OblaTec.BW2Browser.Forms.Filters
        Dim Filters As OblaTec.BW2Browser.Forms.Filters

        If TypeOf (m_Control) Is OblaTec.BW2Browser.Forms.IFilterableControl Then Filters = CType(m_Control, OblaTec.BW2Browser.Forms.IFilterableControl).Filters
        Return Filters
    End Function
#End Region

    ''' <summary>
    ''' Lists the control's filters for picking. A double-click applies one and closes the form, the
    ''' toolbar applies the selection and stays open, and expanded nodes persist per control.
    ''' </summary>
    Friend Class MyFilters

        Inherits FilterBrowser

#Region "Events"
        Protected Overrides Sub OnFillToolBar()
            MyBase.OnFillToolBar()
            ' The form's own toolbar is hidden and its actions move to the grid's toolbar. Each
            ' button is added only if missing, so repeated fills do not duplicate it.
            Me.Host.ToolBar.Visible = False

            Dim TreeGrid As OblaTec.BW2Browser.Controls.TreeGrid = CType(Me.Host("TGMyFilters"), OblaTec.BW2Browser.Controls.TreeGrid)
            If Not TreeGrid.ToolBar.Exists("AddFilter") Then TreeGrid.ToolBar.Add("AddFilter", "ApplyFilter", "filter_apply", "TTTApplyFilter")
            If Not TreeGrid.ToolBar.Exists("EditFilters") Then TreeGrid.ToolBar.Add("EditFilters", "EditFilters", "filterwizard", "TTTEditFilters")
        End Sub

        Protected Overrides Sub OnControlEvent(ByVal sender As OblaTec.BW2Browser.Forms.Control, ByVal e As ControlEventArg)
            MyBase.OnControlEvent(sender, e)
            If m_Control Is Nothing Then Exit Sub

            Select Case sender.Name
                Case "TGMyFilters"
                    If TypeOf e Is OblaTec.BW2Browser.Controls.TreeGrid.RefreshingData Then
                        ' refresh my filters treegrid
                        With CType(e, OblaTec.BW2Browser.Controls.TreeGrid.RefreshingData)
                            Dim Filters As OblaTec.BW2Browser.Forms.Filters = GetFilters(m_Control)
                            If Not Filters Is Nothing Then
                                .Handled = True
                                ' The selected GUID is captured before RefreshData so that a
                                ' change caused by the refresh can be detected and pushed to the
                                ' control. Setting Handled and Table hands the grid the freshly
                                ' loaded table in place of its own load.
                                Dim FilterGUID As String = Filters.SelectedFilterGUID
                                Filters.RefreshData()
                                .Table = Filters.Table
                                ' value changed? refresh control
                                If (FilterGUID <> Filters.SelectedFilterGUID) Then Filters.RefreshControlData()
                            End If
                        End With

                    ElseIf TypeOf e Is OblaTec.BW2Browser.Controls.TreeGrid.DoubleClickRow Then
                        e.Handled = True
                        ' double click? add filter and close browser
                        Dim Key As String = GetFilterKey(DirectCast(sender, OblaTec.BW2Browser.Controls.TreeGrid).InnerTable, True)
                        If Key <> "" Then
                            AddFilter(Key)
                            Me.Close()
                        End If

                    ElseIf e.Name = "MenuItem.AddFilter" Then
                        e.Handled = True
                        ' add filters
                        Dim Key As String = GetFilterKey(DirectCast(sender, OblaTec.BW2Browser.Controls.TreeGrid).InnerTable, False)
                        If Key <> "" Then
                            AddFilter(Key)
                        End If

                    ElseIf e.Name = "MenuItem.EditFilters" Then
                        e.Handled = True
                        ' show filter browser
                        ShowAllFilterBrowser()
                    End If

            End Select
        End Sub

        Protected Overrides Sub OnLayout()
            ' Expanded nodes load under the control's GUID plus a fixed suffix, the same key
            ' OnClose saves to, so each control keeps its own expansion state. For controls that
            ' are not a TreeGrid, nothing is restored.
            If TypeOf (m_Control) Is OblaTec.BW2Browser.Controls.TreeGrid Then
                Dim MyFiltersTreeGrid As OblaTec.BW2Browser.Controls.TreeGrid = CType(m_Control, OblaTec.BW2Browser.Controls.TreeGrid)
                CType(Me.Host("TGMyFilters"), OblaTec.BW2Browser.Controls.TreeGrid).LoadUserExpanded(MyFiltersTreeGrid.GUID & "_MyFilterBrowserExpandeds")
            End If
        End Sub

        Protected Overrides Sub OnLayoutComplete()
            ' get filter and selection
            Dim Filters As OblaTec.BW2Browser.Forms.Filters = GetFilters(m_Control)
            If Not Filters Is Nothing Then
                ' Preselects the rows of the filters currently applied to the control.
                Dim ItemIDs As Int64() = Filters.GetSelectedFilterIDs()
                Dim MyFiltersTreeGrid As OblaTec.BW2Browser.Controls.TreeGrid = CType(Me.Host("TGMyFilters"), OblaTec.BW2Browser.Controls.TreeGrid)
                MyFiltersTreeGrid.SetSelection(ItemIDs)
                ' avoid event after that
                MyFiltersTreeGrid.IgnoreEvents = True
            End If
        End Sub

        Protected Overrides Sub OnClose(ByRef cancel As Boolean)
            ' Must build the same key as OnLayout, or the saved expansion is never read back.
            If TypeOf (m_Control) Is OblaTec.BW2Browser.Controls.TreeGrid Then
                Dim MyFiltersTreeGrid As OblaTec.BW2Browser.Controls.TreeGrid = CType(m_Control, OblaTec.BW2Browser.Controls.TreeGrid)
                CType(Me.Host("TGMyFilters"), OblaTec.BW2Browser.Controls.TreeGrid).SaveUserExpanded(MyFiltersTreeGrid.GUID & "_MyFilterBrowserExpandeds")
            End If
        End Sub
#End Region

#Region "Methods"
        Private Sub AddFilter(ByVal Key As String)
            ' FilterInfo is filled field by field without New, so it is a value type. The key is
            ' stamped with the current time before being added to the control's Filters.
            Dim Info As OblaTec.BW2Browser.Forms.Filters.FilterInfo
            Info.Key = Key
            Info.DateTime = Date.Now
            Dim Filters As OblaTec.BW2Browser.Forms.Filters = GetFilters(m_Control)
            If Not Filters Is Nothing Then
                Filters.Add(Info, True)
            End If
        End Sub

        ''' <summary>
        ''' With Current True only the current row is used. Otherwise all selected rows are used:
        ''' plain keys are joined by "; ", and property-value keys are grouped by filter GUID into
        ''' one CONTAINS(...) term per group.
        ''' </summary>
        Private Function GetFilterKey(ByVal Table As OblaTec.BW2Browser.Tools.Table, ByVal Current As Boolean) As String
            Dim FilterString As String = ""
            If Current Then
                Dim key As String = CStr(Table.GetValue("Key"))
                If (key <> "") Then
                    If FilterString <> "" Then FilterString &= "; "
                    ' A single property-value key is wrapped alone, for example "propertyvalue_a"
                    ' becomes "CONTAINS(propertyvalue_a)".
                    If (key.StartsWith("propertyvalue_", StringComparison.InvariantCultureIgnoreCase)) Then
                        FilterString &= "CONTAINS(" & key & ")"
                    Else
                        FilterString &= key
                    End If
                End If
            Else
                ' Maps each filter GUID from Filters.GetKeyFilterGUID to a Hashtable of its
                ' distinct property-value keys, so a key seen twice is listed once.
                Dim HT_PropertyFilterGroup As New Hashtable()
                For Index As Integer = 0 To Table.Rows.Count - 1
                    If Table.Rows.Selected(Index) Then
                        Dim Key As String = CStr(Table.GetValue(Index, "Key"))
                        If (Key <> "") Then
                            If (Key.StartsWith("propertyvalue_", StringComparison.InvariantCultureIgnoreCase)) Then
                                Dim keyFilterGUID As String = Filters.GetKeyFilterGUID(Key)
                                If (HT_PropertyFilterGroup.ContainsKey(keyFilterGUID)) Then
                                    Dim PropertyValueKeys As Hashtable = CType(HT_PropertyFilterGroup(keyFilterGUID), Hashtable)
                                    If (Not PropertyValueKeys.ContainsKey(Key)) Then
                                        PropertyValueKeys.Add(Key, Key)
                                        HT_PropertyFilterGroup(keyFilterGUID) = PropertyValueKeys
                                    End If
                                Else
                                    Dim PropertyValueKeys As New Hashtable
                                    PropertyValueKeys.Add(Key, Key)
                                    HT_PropertyFilterGroup.Add(keyFilterGUID, PropertyValueKeys)
                                End If
                            Else
                                If FilterString <> "" Then FilterString &= "; "
                                FilterString &= Key
                            End If
                        End If
                    End If
                Next

                ' Group terms follow all plain keys. For example, keys K1, propertyvalue_a and
                ' propertyvalue_b, with a and b in one group, give "K1;
                ' CONTAINS(propertyvalue_a/propertyvalue_b)". Hashtable order is unspecified, so
                ' group and value order can vary.
                If (HT_PropertyFilterGroup.Count <> 0) Then
                    Dim groupEnumerator As IEnumerator = HT_PropertyFilterGroup.Keys.GetEnumerator()
                    Do While (groupEnumerator.MoveNext())
                        Dim PropertyValueKeys As Hashtable = DirectCast(HT_PropertyFilterGroup(groupEnumerator.Current), Hashtable)
                        Dim InList As String = ""
                        Dim PropertyValueKeysEnumerator As IEnumerator = PropertyValueKeys.Keys.GetEnumerator()
                        Do While (PropertyValueKeysEnumerator.MoveNext())
                            If (InList <> "") Then InList &= "/"
                            InList &= CType(PropertyValueKeys(PropertyValueKeysEnumerator.Current), String)
                        Loop
                        If FilterString <> "" Then FilterString &= "; "
                        FilterString &= "CONTAINS(" & InList & ")"
                    Loop

                End If
            End If
            Return FilterString
        End Function

        Private Sub ShowAllFilterBrowser()
            Dim FilterBrowserItem As AllFilters = Nothing

            Try
                ' Creates the AllFilters form from a fixed GUID and shares m_Control so that it
                ' manages the same control's filters; the dialog is modal. On failure the error is
                ' traced against the control and a partly created form is closed.
                FilterBrowserItem = CType(Me.CreateItem("926c8f76-dbf5-4350-9f38-ab43cf516b47", False), AllFilters)
                FilterBrowserItem.m_Control = m_Control
                FilterBrowserItem.ShowDialog()
            Catch ex As Exception
                Me.m_Portal.Trace.BW2Trace(ex, m_Control)
                If Not FilterBrowserItem Is Nothing Then
                    FilterBrowserItem.Close()
                    FilterBrowserItem = Nothing
                End If
            End Try
        End Sub
#End Region

    End Class

    ''' <summary>
    ''' Manages all filters: it gates the grid's delete and open commands and creates or opens
    ''' Filter items wired to the control's Filters.
    ''' </summary>
    Friend Class AllFilters

        Inherits FilterBrowser

#Region "Events"
        Protected Overrides Sub OnControlEvent(ByVal sender As OblaTec.BW2Browser.Forms.Control, ByVal e As ControlEventArg)
            MyBase.OnControlEvent(sender, e)
            If m_Control Is Nothing Then Exit Sub

            Select Case sender.Name
                Case "TGFilters"
                    ' delete and open disabled for filters other then own ones (only admin can do everything)
                    If TypeOf e Is OblaTec.BW2Browser.Controls.TreeGrid.QueryMenuItemEnabled Then
                        Dim FiltersTreeGrid As OblaTec.BW2Browser.Controls.TreeGrid = DirectCast(sender, OblaTec.BW2Browser.Controls.TreeGrid)
                        With DirectCast(e, OblaTec.BW2Browser.Controls.TreeGrid.QueryMenuItemEnabled)
                            ' Rows below index 0 leave the menu state at its default.
                            If FiltersTreeGrid.InnerTable.CurrentRowIndex < 0 Then Exit Sub

                            ' Delete and Open are disabled unless the user is a solution
                            ' developer, holds the role with the fixed GUID, or owns the row.
                            ' Owning the row needs a Filter_User_ID column equal to the user's ID,
                            ' so a grid without that column counts as not owned. For example, user
                            ' 7 on a row with Filter_User_ID 9 gets both items disabled.
                            Dim IsSolutionDeveloper As Boolean = Me.Portal.User.IsSolutionDeveloper
                            Dim CurrentUserIsInRole As Boolean = Me.Portal.User.IsInRole("819a0c28-d301-4ba4-a4cd-eb82ff23618a")
                            If Not IsSolutionDeveloper AndAlso Not CurrentUserIsInRole AndAlso (.Key = "DeleteItem" OrElse .Key = "OpenItem") AndAlso (IsNothing(FiltersTreeGrid.InnerTable.Columns("Filter_User_ID")) OrElse Me.Portal.User.ID <> CLng(FiltersTreeGrid.InnerTable.GetValue("Filter_User_ID"))) Then
                                .Handled = True
                                .Return = False
                            End If
                        End With

                    ElseIf e.Name = "MenuItem.NewItem" Then
                        Dim Filters As OblaTec.BW2Browser.Forms.Filters = GetFilters(m_Control)
                        If Not Filters Is Nothing Then
                            e.Handled = True
                            Dim Filter As Filter = CType(Me.CreateItem("c61b677d-29bd-4f83-8f0b-163d350a1072", False), Filter)
                            ' Setting m_Filters turns on the save checks in Filter.OnBeforeSave.
                            Filter.m_Filters = Filters

                            ' set default first solution in which this user has rights
                            ' a dev can be dev of something else than Admin, we find that solutionGUID here because each
                            ' solution can define his own filters
                            Dim SolutionGUID As String = Me.m_Control.Container.BusinessItem.BusinessSolution.GUID
                            ' Developers keep the hosting item's solution as the default; for
                            ' others SolutionGUID is cleared here and only the loop can set it
                            ' again.
                            If Not Me.Portal.User.IsSolutionDeveloper Then
                                SolutionGUID = ""
                                For solIndex As Integer = 0 To Me.Portal.ConfigurationInfo.BusinessSolutionInfos.Count - 1
                                    Dim devSolutionGUID As String = Me.Portal.ConfigurationInfo.BusinessSolutionInfos.GetItem(solIndex).GUID
                                    If Me.Portal.User.IsSolutionDeveloper Then
                                        SolutionGUID = devSolutionGUID
                                        Exit For
                                    End If
                                Next
                            End If

                            ' this "if" never happen as a developper is dev of at least Admin solution
                            If (SolutionGUID = "") Then
                                ' With no solution, the filter is left solution-free and locked.
                                ' Users outside the fixed role are also tied to their own user ID,
                                ' which the ownership check above then matches.
                                Filter.Properties("Filter_BusinessSolution_GUID").Value = ""
                                Filter.Properties("Filter_BusinessSolution_GUID").ReadOnly = True
                                If Not Me.Portal.User.IsInRole("819a0c28-d301-4ba4-a4cd-eb82ff23618a") Then
                                    Filter.Properties("Filter_User_ID").Value = Me.Portal.User.ID
                                    Filter.Properties("Filter_User_ID").ReadOnly = True
                                End If
                            Else
                                Filter.Properties("Filter_BusinessSolution_GUID").Value = SolutionGUID
                            End If
                            Filter.ShowDialog()
                        End If
                    ElseIf e.Name = "MenuItem.OpenItem" Then
                        Dim Filters As OblaTec.BW2Browser.Forms.Filters = GetFilters(m_Control)
                        If Not Filters Is Nothing Then
                            e.Handled = True
                            With CType(sender, OblaTec.BW2Browser.Controls.TreeGrid)
                                ' open in edit mode for developers otherwise readonly
                                Dim OpenStyle As OblaTec.BW2Browser.BusinessObjects.BusinessItem.OpenStyle = OblaTec.BW2Browser.BusinessObjects.BusinessItem.OpenStyle.Normal
                                ' Developers open the filter editable and everyone else read-only.
                                ' The row's Filter_ID picks the item, and Show is non-modal,
                                ' unlike the NewItem dialog.
                                If Not Me.Portal.User.IsSolutionDeveloper Then OpenStyle = OblaTec.BW2Browser.BusinessObjects.BusinessItem.OpenStyle.OpenReadOnly

                                Dim Filter As Filter = CType(Me.OpenItem(CLng(.InnerTable.GetValue("Filter_ID")), OpenStyle, boi:=Nothing), Filter)
                                Filter.m_Filters = Filters
                                Filter.Show()
                            End With
                        End If
                    End If

            End Select
        End Sub
#End Region

    End Class

End Class
End Namespace
