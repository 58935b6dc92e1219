' Collects the parameters of a financial report wizard as business properties, restores them from
' per-user settings and, when OK is clicked, turns the rows selected in the criterion grids into
' an SQL filter fragment. OnCreate registers the properties every variant has. The caller sets the
' Use* flags and then calls Init, which adds the optional properties and loads their saved values.
' OnLayout and OnPropertyChanged show or hide the criterion containers and keep dependent values
' in step, and OnLayoutComplete preselects companies. The OK click writes Runtime_Criterions and
' Runtime_Companies, OnHide saves the settings, and OnCheckForSave stops the wizard object itself
' from being saved.
Imports OblaTec.BW2Browser
Imports OblaTec.BW2Browser.Forms
Imports OblaTec.BW2Browser.Controls
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Infos


Namespace Financials.Reports

    Public Class WizardBase
        Inherits BusinessSuiteBase


#Region "Declarations"

    ''' <summary>
    ''' Default date range, set to January 1 and December 31 of the current year in AddProperties
    ''' when UseDateFromTo is on; LoadUserSettings uses these dates only when no saved date exists.
    ''' </summary>
    Protected m_DateFrom As Date
    Protected m_DateUntil As Date


    ''' <summary>
    ''' Feature switches read by AddProperties, LoadUserSettings, SaveUserSettings, OnLayoutComplete
    ''' and the OK handler. Set them before Init, because the later methods look up properties by
    ''' name that exist only if the matching flag was on when AddProperties ran; for example,
    ''' Runtime_Companies exists only when UseMultiCompany is on.
    ''' </summary>
    Public UseAccountChart As Boolean = False
    Public UseMultiCompany As Boolean = False
    Public UseDateFromTo As Boolean = False
    Public UseIDFromTo As Boolean = False
    Public UseSeparatePagesFlag As Boolean = False
#End Region
#Region "Business and Folders"

        ''' <summary>
        ''' Properties added here exist whatever the flags, so later code reads them without checks.
        ''' The Runtime_IsCriterion names follow a pattern: the rest of the name, with "_Dimension"
        ''' removed and "s" added, names a container, and the rest as it stands names a column. For
        ''' example, Runtime_IsCriterionBusinessUnit_Dimension maps to ContainerBusinessUnits and
        ''' FinancialDocumentItem_BusinessUnit_Dimension_ID.
        ''' </summary>
        Protected Overrides Sub OnCreate()
            MyBase.OnCreate()

            Properties.Add("Runtime_ReportGUID", BusinessProperty.BusinessPropertyDataTypeEnum.tString)
            Properties.Add("Runtime_AdditionalTitle", BusinessProperty.BusinessPropertyDataTypeEnum.tString)
            Properties.Add("Runtime_WithProvisionals", BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean)
            Properties.Add("Runtime_WithSystemAccounts", BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean)
            Properties.Add("Runtime_Criterions", BusinessProperty.BusinessPropertyDataTypeEnum.tString)
            Properties.Add("Runtime_IsCriterionCostUnit", BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean)
            Properties.Add("Runtime_IsCriterionBusinessUnit_Dimension", BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean)
            Properties.Add("Runtime_IsCriterionProfitCenter_Dimension", BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean)
            Properties.Add("Runtime_IsCriterionProject", BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean)
            Properties.Add("Runtime_IsCriterionPersonnel", BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean)
            Properties.Add("Runtime_SuppressZero", BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean)

        End Sub

#End Region
#Region "UserDialogs"

        ''' <summary>
        ''' Persists the current choices whenever the dialog hides, so the next Init restores them.
        ''' </summary>
        Protected Overrides Sub OnHide()
            MyBase.OnHide()
            SaveUserSettings()
        End Sub

        ''' <summary>
        ''' The order matters: LoadUserSettings assigns properties by name, so AddProperties must
        ''' create the optional ones first.
        ''' </summary>
        Public Sub Init()
            AddProperties()
            LoadUserSettings()
        End Sub

        ''' <summary>
        ''' Values may have been loaded while no host existed, and SetContainer does nothing without
        ''' a host. Calling it again after the base layout brings each criterion container in line
        ''' with its checkbox.
        ''' </summary>
        Protected Overrides Sub OnLayout()


            MyBase.OnLayout()

            For Each Prop As BusinessProperty In Properties.GetProperties
                If Prop.Name.StartsWith("Runtime_IsCriterion") Then
                    SetContainer(Prop.Name, Prop.Value)
                End If
            Next

        End Sub

        Protected Overrides Sub OnLayoutComplete()
            MyBase.OnLayoutComplete()
            Try



                ' Preselects rows in the TGCompanies grid. When the company selector cache is
                ' enabled and the user has the Financial role on the current company, only that
                ' company is selected; otherwise the comma-separated list saved by the last run is
                ' used.
                If UseMultiCompany Then
                    Dim DoneByKMS As Boolean = False
                    If KnowledgeDesktopUtils.CurrentCompanySelectorCache.Instance.Enabled Then
                        Const Role As String = "Financial"
                        With KnowledgeDesktopUtils.CurrentCompanySelectorCache.Instance
                            Dim CompanyID As Integer = .CurrentUserCompany
                            If .DoesUserHaveCompanyPermission(CompanyID, Role) Then
                                Dim CompaniesGrid As BW2Browser.Controls.TreeGrid = Host.Control("TGCompanies")
                                ' The grid is refreshed before SetSelection so that the rows to be
                                ' selected are loaded.
                                CompaniesGrid.RefreshData()
                                CompaniesGrid.SetSelection(New Long() {CompanyID})
                                DoneByKMS = True
                            End If
                        End With
                    End If
                    ' Reached when the cache is disabled or the permission check fails; an empty
                    ' saved list leaves the grid unselected.
                    If Not DoneByKMS Then   'Legacy
                        If UserSettings.KeyExists("Runtime_Companies") Then
                            Dim Companies As Long() = TextConverter.SplitToIDs(UserSettings.GetString("Runtime_Companies"), ",")
                            If (Companies.Length > 0) Then
                                Dim CompaniesGrid As BW2Browser.Controls.TreeGrid = Host.Control("TGCompanies")
                                CompaniesGrid.RefreshData()
                                CompaniesGrid.SetSelection(Companies)
                            End If
                        End If
                    End If
                End If

            Catch ex As Exception
                ' Any failure during preselection is logged and swallowed, so the dialog still
                ' opens.
                Portal.Trace.Log(ex, Me)
            End Try
        End Sub


        ''' <summary>
        ''' The base handler runs first, then the values that depend on the changed property are
        ''' updated.
        ''' </summary>
        Protected Overrides Sub OnPropertyChanged(ByVal sender As OblaTec.BW2Browser.BusinessObjects.BusinessProperty, ByVal OldValue As Object)
            MyBase.OnPropertyChanged(sender, OldValue)
            ' Toggling a criterion checkbox immediately shows or hides its selection container.
            If sender.Name.StartsWith("Runtime_IsCriterion") Then
                SetContainer(sender.Name, sender.Value)
            End If


            Select Case sender.Name
                ' Keeps the range ordered: if From is moved past Until, Until is set to the same
                ' date. An empty From, or a From at or before Until, leaves Until unchanged.
                Case "Runtime_DateFrom"
                    If Not sender.IsEmpty Then
                        If CDate(sender.Value) > CDate(Properties("Runtime_DateUntil").Value) Then Properties("Runtime_DateUntil").Value = sender.Value
                    End If
                ' Picking a start account overwrites the end account with the same ID, giving a
                ' one-account range that the user can then widen.
                Case "Runtime_AccountIDFrom"
                    Properties("Runtime_AccountIDUntil").Value = sender.Value

                ' On a company change, only the first TreeGrid named TGCostUnits is reloaded. The
                ' account chart is cleared because its validation rule refers to
                ' Runtime_Company_ID, and its lookup control is enabled only while the company ID
                ' is non-zero.
                Case "Runtime_Company_ID"
                    If Not Host Is Nothing Then
                        For Each ctl As BW2Browser.Forms.Control In Host.GetControls
                            If TypeOf ctl Is BW2Browser.Controls.TreeGrid AndAlso ctl.Name = "TGCostUnits" Then
                                DirectCast(ctl, BW2Browser.Controls.TreeGrid).RefreshData()
                                Exit For
                            End If
                        Next
                    End If


                    If Properties.Exists("Runtime_AccountChart_ID") Then
                        Dim Prop = Properties("Runtime_AccountChart_ID")
                        If Not Prop.FindControl Is Nothing Then
                            Prop.Value = String.Empty
                            Prop.FindControl.Enabled = CInt(Properties("Runtime_Company_ID").Value) <> 0
                        End If
                    End If

                Case "Runtime_ReportGUID"

                    ' For the reports listed in IsProfitAndLossReport, the system-accounts option
                    ' becomes read-only, and LoadUserSettings and SaveUserSettings skip it.
                    ' Choosing any other report makes it editable again.
                    Dim isProfitLossReport As Boolean = IsProfitAndLossReport(sender.Value)
                    With Properties("Runtime_WithSystemAccounts")
                        .ManagedValue = Not isProfitLossReport
                        .ReadOnly = isProfitLossReport
                    End With
            End Select
        End Sub

#End Region
#Region "Profit and Loss"

        ''' <summary>
        ''' Returns True only for the five report GUID strings listed; any other string, including
        ''' an empty one, returns False.
        ''' </summary>
        Private Function IsProfitAndLossReport(reportGuid As String) As Boolean
            Select Case reportGuid
                Case "7d133d44-9f14-4533-afab-479cb889f197", "74b710a9-b090-4c87-93be-395c4ff12d8c", "0699fb98-0cd4-49d1-85c0-622438af4090", "01eefbf5-5a3b-418e-9e90-f3172c9625e1", "c7d308f2-0760-4522-b166-e6eba5fe692b"
                    Return True
                Case Else
                    Return False
            End Select
        End Function

#End Region
#Region "Suppression"

        ''' <summary>
        ''' Only a Click on ButtonOK is handled here; every other control event goes to the base
        ''' class alone.
        ''' </summary>
        Protected Overrides Sub OnControlEvent(ByVal sender As OblaTec.BW2Browser.Forms.Control, ByVal e As OblaTec.BW2Browser.Forms.ControlEventArg)
            MyBase.OnControlEvent(sender, e)

            If e.Name = "Click" AndAlso sender.Name = "ButtonOK" Then
                Try

                    ' CheckDataComplete runs before anything is written. If it raises
                    ' BW2DataException, the filter and company list stay as they were and
                    ' DialogResult is not set.
                    CheckDataComplete()

                    Dim CriterionFilterSQL As String = ""

                    ' Each checked criterion with at least one selected row adds one clause. For
                    ' example, Runtime_IsCriterionProject with rows 4 and 9 selected adds " AND
                    ' FinancialDocumentItem_Project_ID IN (4,9)". Because each clause begins with
                    ' " AND ", the text is meant to follow an existing condition.
                    For Each Prop As BusinessProperty In Properties.GetProperties
                        If Prop.Name.StartsWith("Runtime_IsCriterion") AndAlso CBool(Prop.Value) Then
                            Dim Grid As TreeGrid = Nothing
                            ' Uses the same container naming rule as SetContainer, so a criterion
                            ' property and its container must keep matching names.
                            Dim Cont As BW2Browser.Forms.Container = Host.Container("Container" & Prop.Name.Replace("Runtime_IsCriterion", "").Replace("_Dimension", "") & "s")
                            ' Only the first page of the container is scanned. A TreeGrid placed
                            ' directly on the page is taken, and for an embedded FormHost its grid
                            ' named TreeGridSearchResult is taken. The inner Exit For leaves only
                            ' the inner loop, so later controls on the page are still examined.
                            For I As Integer = 0 To Cont.Pages(0).Controls.Count - 1
                                If TypeOf Cont.Pages(0).Controls(I) Is TreeGrid Then
                                    Grid = CType(Cont.Pages(0).Controls(I), TreeGrid)
                                    Exit For
                                ElseIf TypeOf Cont.Pages(0).Controls(I) Is FormHost Then

                                    For Each CCtrl As BW2Browser.Forms.Control In CType(Cont.Pages(0).Controls(I), FormHost).GetControls
                                        If TypeOf CCtrl Is TreeGrid AndAlso CCtrl.Name = "TreeGridSearchResult" Then
                                            Grid = CType(CCtrl, TreeGrid)
                                            Exit For
                                        End If
                                    Next

                                End If
                            Next
                            ' If a checked criterion has no grid in its container, or no rows are
                            ' selected in it, that criterion adds nothing to the filter.
                            If Not Grid Is Nothing AndAlso Grid.GetSelectedIDs.Length > 0 Then
                                CriterionFilterSQL = CriterionFilterSQL & " AND "
                                CriterionFilterSQL = CriterionFilterSQL & "FinancialDocumentItem_" & Prop.Name.Replace("Runtime_IsCriterion", "") & "_ID IN ("
                                CriterionFilterSQL = CriterionFilterSQL & TextConverter.Join(Grid.GetSelectedIDs, ",")
                                CriterionFilterSQL = CriterionFilterSQL & ")"
                            End If
                        End If
                    Next
                    ' Assigned even when empty, so unchecking every criterion clears a filter left
                    ' from an earlier run.
                    Properties("Runtime_Criterions").Value = CriterionFilterSQL
                    ' Stored as comma-separated IDs; SaveUserSettings persists it and
                    ' OnLayoutComplete reads it back on the legacy path.
                    If UseMultiCompany Then Properties("Runtime_Companies").Value = TextConverter.Join(CType(Host.Control("TGCompanies"), BW2Browser.Controls.TreeGrid).GetSelectedIDs, ",")
                    ' Reached only after the check and the filter building have succeeded.
                    DialogResult = BusinessItem.BW2DialogResult.OK

                Catch ex As BW2DataException
                    ' Marks the click as handled and passes the data error to OnDataException,
                    ' leaving the dialog open.
                    e.Handled = True
                    OnDataException(ex, False)
                End Try
            End If

        End Sub

#End Region
#Region "Properties"

        ''' <summary>
        ''' Overridable so derived wizards can add their own properties; each optional property is
        ''' created only when its Use* flag is on.
        ''' </summary>
        Protected Overridable Sub AddProperties()

            If UseAccountChart Then
                Dim Prop As BusinessProperty


                ' The validation rule refers to Runtime_Company_ID, which is why a company change
                ' clears the chart.
                Prop = Properties.Add("Runtime_AccountChart_ID", BusinessProperty.BusinessPropertyDataTypeEnum.tID)
                Prop.BrowseGUID = "c9484013-0d32-4ea6-a730-a93301723048"
                Prop.UserValidationRuleSQL = "(AccountChart_Company_ID = 0[{Runtime_Company_ID}] OR AccountChart_ItemSecurityActive = 0)"
                Prop.RequiresValue = True
                Prop.MustNotSave = False

            End If


            ' The company property is always added. In multi-company mode it is optional and the
            ' ID list lives in Runtime_Companies; otherwise it is required.
            With Properties.Add("Runtime_Company_ID", BusinessProperty.BusinessPropertyDataTypeEnum.tID)
                .BrowseGUID = "73282322-ad0b-4ad0-a08c-4af49deee133"
                .UserValidationRuleSQL = "([{SQLTemplate.Company.WhereAllowROLE(ROLE=Financials)}])"

                If UseMultiCompany Then
                    Properties.Add("Runtime_Companies", BusinessProperty.BusinessPropertyDataTypeEnum.tString)
                    .RequiresValue = False
                Else
                    .RequiresValue = True
                    .MustNotSave = False
                End If

            End With
            If UseDateFromTo Then
                ' These defaults are only stored here; LoadUserSettings assigns them to the
                ' properties when nothing is saved.
                m_DateFrom = New Date(Date.Now.Year, 1, 1)
                m_DateUntil = New Date(Date.Now.Year, 12, 31)
                With Properties.Add("Runtime_DateFrom", BusinessProperty.BusinessPropertyDataTypeEnum.tDate)
                    .RequiresValue = True
                    .MustNotSave = False
                End With
                With Properties.Add("Runtime_DateUntil", BusinessProperty.BusinessPropertyDataTypeEnum.tDate)
                    .RequiresValue = True
                    .MustNotSave = False
                End With
            End If

            ' Both ends of the account range use the same browse GUID, so they pick from the same
            ' list.
            If UseIDFromTo Then
                With Properties.Add("Runtime_AccountIDFrom", BusinessProperty.BusinessPropertyDataTypeEnum.tID)
                    .BrowseGUID = "87aeda5d-8bc8-4eeb-aa12-5c2e18f9ba2b"
                    .RequiresValue = True
                    .MustNotSave = False
                End With
                With Properties.Add("Runtime_AccountIDUntil", BusinessProperty.BusinessPropertyDataTypeEnum.tID)
                    .BrowseGUID = "87aeda5d-8bc8-4eeb-aa12-5c2e18f9ba2b"
                    .RequiresValue = True
                    .MustNotSave = False
                End With
            End If

            ' Runtime_OnSeparatePages is only created here; LoadUserSettings restores it only when
            ' a saved value exists.
            If UseSeparatePagesFlag Then
                Properties.Add("Runtime_OnSeparatePages", BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean)
            End If
        End Sub

        ''' <summary>
        ''' Shows or hides the container that belongs to a criterion property. When the container is
        ''' shown, it is expanded and the first control on its page reloads its data. Without a
        ''' host, or without a matching container, nothing happens, and any exception, such as a
        ''' failed cast, is swallowed without a trace.
        ''' </summary>
        Protected Overridable Sub SetContainer(ByVal PropName As String, ByVal b As Boolean)
            Try
                If Not Host Is Nothing Then
                    Dim ContainerKey As String = "Container" & PropName.Replace("Runtime_IsCriterion", "").Replace("_Dimension", "") & "s"
                    If Not Host.Container(ContainerKey) Is Nothing Then
                        Dim Cont As BW2Browser.Forms.Container = Host.Container(ContainerKey)
                        With Cont
                            .Visible = b
                            If .Visible Then
                                .Expanded = True
                                CType(Cont, BW2Browser.Forms.ControlContainer).Page.Controls(0).RefreshData()
                            End If
                        End With
                    End If
                End If
            Catch ex As Exception

            End Try
        End Sub

        ''' <summary>
        ''' Keys that were never saved fall back to defaults: WithProvisionals and
        ''' WithSystemAccounts become True, and every criterion checkbox becomes False.
        ''' </summary>
        Protected Overridable Sub LoadUserSettings()

            If UserSettings.KeyExists("Runtime_WithProvisionals") Then
                Properties("Runtime_WithProvisionals").Value = UserSettings.GetBoolean("Runtime_WithProvisionals")
            Else
                Properties("Runtime_WithProvisionals").Value = True
            End If

            If Not Properties("Runtime_WithSystemAccounts").ReadOnly Then 'Don't load user settings if it should not be editable - it will be always True then
                If UserSettings.KeyExists("Runtime_WithSystemAccounts") Then
                    Properties("Runtime_WithSystemAccounts").Value = UserSettings.GetBoolean("Runtime_WithSystemAccounts")
                Else
                    Properties("Runtime_WithSystemAccounts").Value = True
                End If
            End If

            For Each Prop As BusinessProperty In Properties.GetProperties
                If Prop.Name.StartsWith("Runtime_IsCriterion") Then
                    If UserSettings.KeyExists(Prop.Name) Then
                        Properties(Prop.Name).Value = UserSettings.GetBoolean(Prop.Name)
                    Else
                        Properties(Prop.Name).Value = False
                    End If
                End If
            Next

            ' The company from the selector cache counts as applied only if the property reads
            ' back the same ID after the assignment; otherwise the legacy path runs.
            Dim DoneByKMS As Boolean = False
            If KnowledgeDesktopUtils.CurrentCompanySelectorCache.Instance.Enabled Then
                Const Role As String = "Financial"
                With KnowledgeDesktopUtils.CurrentCompanySelectorCache.Instance
                    Dim CompanyID As Integer = .CurrentUserCompany
                    If .DoesUserHaveCompanyPermission(CompanyID, Role) Then
                        Properties("Runtime_Company_ID").Value = CompanyID
                        DoneByKMS = (CompanyID = CLng(Properties("Runtime_Company_ID").Value))
                    End If
                End With
            End If
            ' A saved company ID is used only if it is non-zero and COUNT finds a matching
            ' terpCompanies row that also passes the property's validation rule (a count of 0
            ' converts to False). If the value is still zero afterwards, TrySetIDPropertyIfEmpty
            ' may fill it.
            If Not DoneByKMS Then   'Legacy
                If UserSettings.KeyExists("Runtime_Company_ID") Then
                    Dim i As Long = UserSettings.GetLong("Runtime_Company_ID")
                    If i <> 0 AndAlso CType(Portal.GetSQLValue("SELECT COUNT(Company_ID) FROM terpCompanies WHERE Company_ID = " & i & " AND " & Properties("Runtime_Company_ID").GetValidationRuleSQL), Boolean) Then
                        Properties("Runtime_Company_ID").Value = i
                    End If
                End If

                Me.TrySetIDPropertyIfEmpty("Runtime_Company_ID")
            End If
            ' Saved dates win over the current-year defaults from AddProperties. They are assigned
            ' without checking their order.
            If UseDateFromTo Then
                If UserSettings.KeyExists("Runtime_DateFrom") Then
                    Properties("Runtime_DateFrom").Value = UserSettings.GetDate("Runtime_DateFrom")
                Else
                    Properties("Runtime_DateFrom").Value = m_DateFrom
                End If

                If UserSettings.KeyExists("Runtime_DateUntil") Then
                    Properties("Runtime_DateUntil").Value = UserSettings.GetDate("Runtime_DateUntil")
                Else
                    Properties("Runtime_DateUntil").Value = m_DateUntil
                End If
            End If
            ' Same check as for the company: the saved chart must exist and pass the chart's
            ' validation rule, which depends on the company already loaded above.
            If UseAccountChart Then
                If UserSettings.KeyExists("Runtime_AccountChart_ID") Then
                    Dim i As Long = UserSettings.GetLong("Runtime_AccountChart_ID")
                    If i <> 0 AndAlso CType(Portal.GetSQLValue("SELECT COUNT(AccountChart_ID) FROM terpAccountCharts WHERE AccountChart_ID = " & i & " AND " & Properties("Runtime_AccountChart_ID").GetValidationRuleSQL), Boolean) Then
                        Properties("Runtime_AccountChart_ID").Value = i
                    End If
                End If
                Me.TrySetIDPropertyIfEmpty("Runtime_AccountChart_ID")
            End If
            ' Saved account IDs are assigned without a database check; only an empty value is then
            ' filled from the cache.
            If UseIDFromTo Then
                If UserSettings.KeyExists("Runtime_AccountIDFrom") Then
                    Properties("Runtime_AccountIDFrom").Value = UserSettings.GetLong("Runtime_AccountIDFrom")
                End If
                Me.TrySetIDPropertyIfEmpty("Runtime_AccountIDFrom")
                If UserSettings.KeyExists("Runtime_AccountIDUntil") Then
                    Properties("Runtime_AccountIDUntil").Value = UserSettings.GetLong("Runtime_AccountIDUntil")
                End If
                Me.TrySetIDPropertyIfEmpty("Runtime_AccountIDUntil")
            End If
            ' With no saved value, Runtime_OnSeparatePages keeps whatever value it already has.
            If UseSeparatePagesFlag Then
                If UserSettings.KeyExists("Runtime_OnSeparatePages") Then
                    Properties("Runtime_OnSeparatePages").Value = UserSettings.GetBoolean("Runtime_OnSeparatePages")
                End If
            End If
        End Sub

        ''' <summary>
        ''' Values whose text is empty are skipped, so clearing a field keeps the previously saved
        ''' value rather than erasing it.
        ''' </summary>
        Protected Overridable Sub SaveUserSettings()


            UserSettings.SetValue("Runtime_WithProvisionals", CBool(Properties("Runtime_WithProvisionals").Value))
            If Not Properties("Runtime_WithSystemAccounts").ReadOnly Then 'Don't save user settings if it should not be editable - it will be always True then
                UserSettings.SetValue("Runtime_WithSystemAccounts", CBool(Properties("Runtime_WithSystemAccounts").Value))
            End If

            For Each Prop As BusinessProperty In Properties.GetProperties
                If Prop.Name.StartsWith("Runtime_IsCriterion") Then
                    UserSettings.SetValue(Prop.Name, CBool(Properties(Prop.Name).Value))
                End If
            Next

            If UseAccountChart Then
                If CStr(Properties("Runtime_AccountChart_ID").Value) <> "" Then
                    UserSettings.SetValue("Runtime_AccountChart_ID", CLng(Properties("Runtime_AccountChart_ID").Value))
                End If
            End If
            ' Checked with Exists instead of a flag, because AddProperties always creates the
            ' company property.
            If Properties.Exists("Runtime_Company_ID") Then
                If CStr(Properties("Runtime_Company_ID").Value) <> "" Then
                    UserSettings.SetValue("Runtime_Company_ID", CLng(Properties("Runtime_Company_ID").Value))
                End If
            End If
            If UseDateFromTo Then
                If CStr(Properties("Runtime_DateFrom").Value) <> "" Then
                    UserSettings.SetValue("Runtime_DateFrom", CDate(Properties("Runtime_DateFrom").Value))
                End If

                If CStr(Properties("Runtime_DateUntil").Value) <> "" Then
                    UserSettings.SetValue("Runtime_DateUntil", CDate(Properties("Runtime_DateUntil").Value))
                End If
            End If
            If UseIDFromTo Then
                If CStr(Properties("Runtime_AccountIDFrom").Value) <> "" Then
                    UserSettings.SetValue("Runtime_AccountIDFrom", CLng(Properties("Runtime_AccountIDFrom").Value))
                End If

                If CStr(Properties("Runtime_AccountIDUntil").Value) <> "" Then
                    UserSettings.SetValue("Runtime_AccountIDUntil", CLng(Properties("Runtime_AccountIDUntil").Value))
                End If
            End If
            If UseMultiCompany Then
                If CStr(Properties("Runtime_Companies").Value) <> "" Then
                    UserSettings.SetValue("Runtime_Companies", CStr(Properties("Runtime_Companies").Value))
                End If
            End If
            If UseSeparatePagesFlag Then
                UserSettings.SetValue("Runtime_OnSeparatePages", CBool(Properties("Runtime_OnSeparatePages").Value))
            End If

        End Sub

        ''' <summary>
        ''' Fills an empty ID property only when the cache for its browse GUID holds exactly one ID.
        ''' With zero or several cached IDs, the value stays 0 and the user has to choose.
        ''' </summary>
        Protected Overridable Sub TrySetIDPropertyIfEmpty(ByVal PropName As String)

            If CLng(Properties(PropName).Value) = 0 Then
                Dim ids As Long() = Portal.Cache.GetCachedIDs(Properties(PropName).BrowseGUID)
                If ids.Length = 1 Then
                    Properties(PropName).Value = ids(0)
                End If
            End If
        End Sub

        ''' <summary>
        ''' DontSave is forced to True whatever the base class decides, so the wizard's values
        ''' persist only through UserSettings.
        ''' </summary>
        Protected Overrides Sub OnCheckForSave(ByRef DontSave As Boolean, ByRef Cancel As Boolean)
            MyBase.OnCheckForSave(DontSave, Cancel)
            DontSave = True
        End Sub

#End Region


    End Class

End Namespace
