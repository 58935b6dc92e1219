' Adds per-user letter and email salutations, a generated mailing address, a duplicate check for
' new records and several shared actions (campaign targeting, vCard export, map lookup) to
' account-like business items. When an item opens, the shared OnOpenItemInternal queues a query
' for the current user's salutation row, OnAfterOpen caches that row, and the Load methods copy it
' into two runtime properties. OnLayout and OnPropertyChanged recompute the fallback salutations
' and mailing address from the name and address fields. OnSaveInternal writes edited runtime
' salutations back into the same save script as the item. Property names are built from the table
' prefix, so subclasses with other prefixes reuse the same logic.
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Database
Imports OblaTec.BW2Browser.Infos
Imports OblaTec.BW2Browser.Tools
Imports Nortavex
Imports Nortavex.Business
Imports Nortavex.Business.Common
Imports OblaTec.BusinessSuite.Personnels
Imports OblaTec.BW2Browser
Imports Nortavex.Business.CRM.Projects
Imports Nortavex.Business.CRM.Projects.CampaignTargetGeneration
Imports Nortavex.Business.CRM.Projects.Campaigns
Imports Nortavex.BW2Client.Extensions

Public Class AccountRelatedBase
    Inherits BusinessSuiteBase

#Region "Declarations"

    ''' <summary>
    ''' Rows loaded for this item and the current user; the first row, if any, feeds both runtime
    ''' salutations and supplies the ID of the record to update on save.
    ''' </summary>
    Dim m_tbPersonnelSalutations As Table = Nothing
    ''' <summary>
    ''' IDs of likely duplicates currently shown in the host's history, kept between property
    ''' changes so entries for records that stop matching can be removed.
    ''' </summary>
    Dim m_DuplicatesIDs As New List(Of Long)

#End Region

#Region "Overrides"

    ''' <summary>
    ''' The runtime salutation properties are added here, at creation, so they exist before
    ''' OnAfterOpen and OnLayout look for them.
    ''' </summary>
    Protected Overrides Sub OnCreate()

        MyBase.OnCreate()
        AddSalutationProperties()

    End Sub

    ''' <summary>
    ''' Shared hook run before the item is loaded; it adds the salutation query to the same script,
    ''' keyed as "&lt;ItemID&gt;_terpPersonnelsSalutations", and OnAfterOpen reads the table back
    ''' under that key. A failure is only logged, so opening the item still goes on and the base
    ''' class hook is still invoked.
    ''' </summary>
    Public Overloads Shared Sub OnOpenItemInternal(ByVal ItemID As Long, ByVal boi As BusinessObjectInfo, ByVal dbs As DBScript)

        Try
            dbs.AddSelect(CStr(ItemID) & "_terpPersonnelsSalutations", DirectCast(boi, StreamBasedInfo).Portal.Application.StartItem.ReplaceSQL(GetPersonnelSalutationSQL(ItemID), True, Nothing, True))
        Catch e As Exception
            DirectCast(boi, StreamBasedInfo).Portal.Trace.Log(e, DirectCast(boi, StreamBasedInfo).Portal.Application.StartItem)
        End Try

        ReflectionInfo.InvokeBaseClass()

    End Sub

    Protected Overrides Sub OnAfterOpen(ByVal rs As OblaTec.BW2Browser.Database.ResultSet)

        MyBase.OnAfterOpen(rs)
        ' The key must match the one built in OnOpenItemInternal; the cached table has to be set
        ' before the two Load calls below, which read from it.
        m_tbPersonnelSalutations = rs.GetTable(CStr(ID) & "_terpPersonnelsSalutations")

        LoadPersonnelSalutation(rs, SalutationType.Letter)
        LoadPersonnelSalutation(rs, SalutationType.Email)

    End Sub

    ''' <summary>
    ''' Runs the salutation dropdown first, then letter before email, because the email default can
    ''' be taken from the letter salutation's value.
    ''' </summary>
    Protected Overrides Sub OnLayout()

        MyBase.OnLayout()
        FillSalutationDropDown()
        FillStandardSalutation(SalutationType.Letter)
        FillStandardSalutation(SalutationType.Email)
        FillStandardMailingAddress()

    End Sub

    Protected Overrides Sub OnPropertyChanged(ByVal sender As BusinessProperty, ByVal OldValue As Object)

        MyBase.OnPropertyChanged(sender, OldValue)

        Try
            ' Uses the second "_" segment as the field name, e.g. "AccountContact_LastName" gives
            ' "LastName" and "Account_Country_Dimension_ID" gives "Country", which is then matched
            ' against the comma lists below.
            Dim Elements() As String = Split(sender.Name, "_")
            ' Runtime_ properties are skipped so that editing the per-user salutations does not
            ' trigger a recomputation of their own fallbacks.
            If Elements.GetUpperBound(0) >= 1 AndAlso Not sender.Name.StartsWith("Runtime_") Then
                Dim PropertyName As String = Elements(1)
                Dim AffectsSalutationList As String = ",lastname,firstname,middlename,salutation,title,"
                Dim AffectsMailingAddress As String = ",addressline1,addressline2,street,pobox,postalcode,city,country,language,"

                ' Salutations depend on the name fields plus function and the two stored
                ' salutations; the leading and trailing commas stop partial matches, so "name"
                ' does not match "lastname".
                If String.Concat(AffectsSalutationList, ",function,lettersalutation1,lettersalutation2,").IndexOf("," & PropertyName & ",", StringComparison.InvariantCultureIgnoreCase) >= 0 Then
                    FillStandardSalutation(SalutationType.Letter)
                    FillStandardSalutation(SalutationType.Email)
                End If

                ' The mailing address depends on the name fields and the address fields but not on
                ' function or the stored salutations, hence the different list.
                If (AffectsSalutationList & AffectsMailingAddress).IndexOf("," & PropertyName & ",", StringComparison.InvariantCultureIgnoreCase) >= 0 Then
                    FillStandardMailingAddress()
                End If
            End If
        Catch ex As Exception
            Portal.Trace.Log(ex, Me)
        End Try

        ' The duplicate check runs only for unsaved items (ID 0), after the fallbacks above have
        ' been refreshed.
        If ID = 0 Then CheckDuplicates(sender)

    End Sub

    ''' <summary>
    ''' Base properties go into the script first, then the personnel salutation record, so both are
    ''' saved in one script.
    ''' </summary>
    Protected Overrides Sub OnSaveInternal(ByVal dbs As DBScript, ByVal propertyResolver As Hashtable)

        MyBase.OnSaveInternal(dbs, propertyResolver)
        SavePersonnelSalutations(dbs)

    End Sub

    ''' <summary>
    ''' Adds one submenu entry per cached campaign target status under the "campaign" menu item,
    ''' using the status ID as the key; OnSharedActionInvoke parses that key back into the ID.
    ''' </summary>
    Public Overloads Shared Sub OnAddActionsMenu(ByVal sharedactions As SharedActions, ByVal ItemID As Long, ByVal boi As BusinessObjectInfo)

        If sharedactions.MenuItem.KeyExists("campaign") Then

            For Each CampaignTargetStatusID In Portal.CurrentInstance.Cache.GetCachedIDs(Constants.Projects.Objects.CampaignTargetStatus.Guid)
                Dim CampaignTargetStatusText As String = Portal.CurrentInstance.Cache.GetItemText(CampaignTargetStatusID, "Medium")
                sharedactions.AddSharedActionToMenu(sharedactions.MenuItem.Item("campaign"), CampaignTargetStatusID, CampaignTargetStatusText)
            Next

        End If

    End Sub

    Public Overloads Shared Sub OnSharedActionInvoke(ByVal ItemID As Long, ByVal boi As BusinessObjectInfo, ByVal ActionMenuItem As SharedActions.ActionMenuItem)

        ' Only entries under the "campaign" menu are handled here; any other action falls through
        ' to the base class call at the end.
        If ActionMenuItem.Parent IsNot Nothing AndAlso ActionMenuItem.Parent.Key = "campaign" Then

            Dim CampaignTargetStatusID As Long = CLng(ActionMenuItem.Key)
            Dim tartgetType As CampaignTargetType
            ' The target type follows from the first business object ID of the selection: accounts
            ' map to Account, contacts to AccountContact, and any other type leaves the method
            ' without calling the base class.
            Dim targetBoid As Long = ActionMenuItem.SharedActions.BOIDs(0)

            If targetBoid = Constants.Accounts.Objects.Account.Id Then
                tartgetType = CampaignTargetType.Account
            ElseIf targetBoid = Constants.Accounts.Objects.Contact.Id Then
                tartgetType = CampaignTargetType.AccountContact
            Else
                Exit Sub
            End If

            ' Continues only if the key really is a campaign target status item, so another
            ' numeric key under the same parent does nothing.
            If ActionMenuItem.Portal.GetItemBOID(CampaignTargetStatusID) = Constants.Projects.Objects.CampaignTargetStatus.Id Then

                Dim callingBusinessItem As BusinessItem = ActionMenuItem.ActionCallerInfo.GetCallingBusinessItem(False)
                Dim returnButton As Forms.MessageBoxButton
                Dim selectedCampaignIds() As Long = callingBusinessItem.BrowseMultiSelect(Constants.Projects.Objects.Campaign.Guid, String.Empty, String.Empty, returnButton)

                ' Stops when the campaign browse is not confirmed with OK or when no items are
                ' selected, so the service is never called with an empty target list.
                If returnButton <> Forms.MessageBoxButton.OK OrElse
                    ActionMenuItem.SharedActions.IDs.Count = 0 Then Exit Sub

                Dim campaignTargetService As ICampaignTargetService = ContainerFactory.GetItem(Of ICampaignTargetService)()

                With New BackgroundProcessSettings With {
                    .Title = callingBusinessItem.GetCaptionByKey("CampaignTargetAssignment")
                }
                    ' The targets are created in a background process; the lambda captures the
                    ' selected campaigns, the status, the target type and the selected IDs.
                    callingBusinessItem.ExecuteAsBackgroundProcess(.Self, Sub(backgroundProcess)

                                                                              Dim progressChanged As Action(Of ProgressEventArgs) =
                                                                                  Sub(args)
                                                                                      ' The service reports progress as a fraction, which
                                                                                      ' is scaled by 100, so 0.25 is shown as 25 percent.
                                                                                      backgroundProcess.SetProgressPercent(args.Percent * 100)
                                                                                      backgroundProcess.SetProgressText(args.Message)
                                                                                  End Sub

                                                                              ' Campaigns are handled one after another, each with
                                                                              ' the full list of selected items.
                                                                              For Each campaignId In selectedCampaignIds
                                                                                  campaignTargetService.CreateOrUpdateTargets(campaignId, CampaignTargetStatusID, tartgetType, ActionMenuItem.SharedActions.IDs, progressChanged)
                                                                              Next

                                                                          End Sub
                                                                          )
                End With
            End If

        End If

        ReflectionInfo.InvokeBaseClass()

    End Sub

    ''' <summary>
    ''' Both properties start with "Runtime_" and have MustNotSave left False; they are saved
    ''' through SavePersonnelSalutations, not as item columns.
    ''' </summary>
    Protected Overridable Sub AddSalutationProperties()

        Properties.Add(GetPersonnelLetterSalutationPropertyName(SalutationType.Letter), BusinessProperty.BusinessPropertyDataTypeEnum.tString, True, PropertyInfo.ContentType.ctNormal, 0).MustNotSave = False
        Properties.Add(GetPersonnelLetterSalutationPropertyName(SalutationType.Email), BusinessProperty.BusinessPropertyDataTypeEnum.tString, True, PropertyInfo.ContentType.ctNormal, 0).MustNotSave = False

    End Sub

    ''' <summary>
    ''' Selects the salutation row for one item and the current user. The bracketed user token is
    ''' left in the text because the caller runs it through ReplaceSQL before it is executed.
    ''' </summary>
    Public Shared Function GetPersonnelSalutationSQL(ByVal ItemID As Long) As String

        Return "SELECT *" & vbNewLine &
        "FROM terpPersonnelsSalutations " & vbNewLine &
        "WHERE PersonnelSalutation_Personnel_ID=[{CurrentUserID}] AND PersonnelSalutation_Item_ID=" & ItemID

    End Function

    ''' <summary>
    ''' Fills the dropdown of whichever property ends in "_Salutation", so the same code serves
    ''' every table prefix.
    ''' </summary>
    Protected Overridable Sub FillSalutationDropDown()

        Common.SalutationHelper.FillSalutationDropDown(FindSalutationProperty())

    End Sub

    ''' <summary>
    ''' Builds the fallback text for one salutation type. The order of precedence is: a salutation
    ''' stored on the item, then (for email only) the item's letter salutation, then the text
    ''' generated from the name fields. The result becomes the fallback of the item's own salutation
    ''' property and of the per-user runtime property.
    ''' </summary>
    Protected Overridable Sub FillStandardSalutation(ByVal Salutation As SalutationType)

        Dim PersonnelLetterSalutationPropertyName As String = GetPersonnelLetterSalutationPropertyName(Salutation)
        Dim PersonnelLetterSalutationPropertyExists As Boolean = Properties.Exists(PersonnelLetterSalutationPropertyName)
        Dim LetterSalutationProperty As BusinessProperty = FindLetterSalutationProperty(Salutation)

        ' Nothing to fill when the item has neither a stored salutation property nor the runtime
        ' property for this type.
        If LetterSalutationProperty IsNot Nothing OrElse PersonnelLetterSalutationPropertyExists Then
            Dim DefaultLetterSalutation As String = ""
            Dim FunctionProperty As BusinessProperty = FindSalutationProperty()

            If FunctionProperty IsNot Nothing Then
                ' Generation needs a chosen salutation or a saved item; an empty new record
                ' produces no default.
                If CStr(FunctionProperty.Value) <> "" OrElse ID <> 0 Then
                    ' The prefix comes from the table of the salutation property, e.g.
                    ' "AccountContact_" leads to reading AccountContact_FirstName,
                    ' AccountContact_LastName and so on.
                    Dim TablePrefix As String = Portal.ConfigurationInfo.GetTableInfo(FunctionProperty.Table).Prefix
                    Dim Data As New SalutationSourceData With {
                        .FirstName = Properties(TablePrefix & "FirstName").ValueAsString,
                        .LastName = Properties(TablePrefix & "LastName").ValueAsString,
                        .MiddleName = Properties(TablePrefix & "MiddleName").ValueAsString,
                        .Salutation = Properties(TablePrefix & "Salutation").ValueAsString,
                        .Title = Properties(TablePrefix & "Title").ValueAsString
                        }
                    DefaultLetterSalutation = ContainerFactory.GetItem(Of ISalutationService)().TryBuildSalutation(UniqueId, Data, Salutation, Nothing)

                    ' Only contacts get a visible notice when no salutation could be built, and
                    ' only when a host is present to show it.
                    If Host IsNot Nothing AndAlso
                        String.IsNullOrEmpty(DefaultLetterSalutation) AndAlso
                        String.Compare(TablePrefix, "AccountContact_", True) = 0 Then

                        Dim msg As String = GetCaptionByKey("SalutationNotSpecified")

                        Host.AddHistoryEntry("SalutationInformation" _
                                             , msg _
                                             , "msgbox1" _
                                             , 0 _
                                             , "" _
                                             , True _
                                             , 5000 _
                                             , 0)

                    End If
                End If
            End If

            ' For email, a non-empty letter salutation replaces the generated text: with
            ' LetterSalutation1 = "Dear Ms Smith" and LetterSalutation2 empty, both fallbacks for
            ' email become "Dear Ms Smith".
            If Salutation = SalutationType.Email Then

                Dim LetterSalutation1Property As BusinessProperty = FindLetterSalutationProperty(SalutationType.Letter)

                If LetterSalutation1Property IsNot Nothing AndAlso CStr(LetterSalutation1Property.Value) <> "" Then
                    DefaultLetterSalutation = CStr(LetterSalutation1Property.Value)
                End If

            End If

            If LetterSalutationProperty IsNot Nothing Then
                ' The item's own property receives the computed default before its own value is
                ' checked, so it never falls back to itself.
                LetterSalutationProperty.FallbackDefaultValue = DefaultLetterSalutation

                ' A value the user has entered on the item takes priority over the computed
                ' default for the per-user runtime property.
                If CStr(LetterSalutationProperty.Value) <> "" Then
                    DefaultLetterSalutation = CStr(LetterSalutationProperty.Value)
                End If

            End If

            If PersonnelLetterSalutationPropertyExists Then
                Properties(PersonnelLetterSalutationPropertyName).FallbackDefaultValue = DefaultLetterSalutation
            End If

        End If

    End Sub

    ''' <summary>
    ''' Copies the cached per-user salutation into the runtime property for this type, using
    ''' LetterSalutation1 for letters and LetterSalutation2 for email, from the first row only. An
    ''' empty value or a missing row leaves the property alone, so its fallback stays in effect.
    ''' </summary>
    Protected Overridable Sub LoadPersonnelSalutation(ByVal rs As ResultSet, ByVal Salutation As SalutationType)

        Try
            Dim PersonnelLetterSalutationPropertyName As String = GetPersonnelLetterSalutationPropertyName(Salutation)

            If Properties.Exists(PersonnelLetterSalutationPropertyName) Then
                Dim PersonnelLetterSalutation As String = ""

                If m_tbPersonnelSalutations IsNot Nothing AndAlso m_tbPersonnelSalutations.RowCount > 0 Then

                    Select Case Salutation

                        Case SalutationType.Letter
                            PersonnelLetterSalutation = CStr(m_tbPersonnelSalutations.GetValue(0, "PersonnelSalutation_LetterSalutation1"))

                        Case SalutationType.Email
                            PersonnelLetterSalutation = CStr(m_tbPersonnelSalutations.GetValue(0, "PersonnelSalutation_LetterSalutation2"))

                    End Select

                End If

                If PersonnelLetterSalutation <> "" Then
                    With Properties(PersonnelLetterSalutationPropertyName)
                        ' OriginalValue is set to the loaded value so that loading itself does not
                        ' count as a change when SavePersonnelSalutations checks HasChanged.
                        .ManagedValue = PersonnelLetterSalutation
                        .OriginalValue = .Value
                    End With
                End If

            End If

        Catch e As Exception
            Portal.Trace.Log(e, Me)
        End Try

    End Sub

    ''' <summary>
    ''' Writes the runtime salutations to the per-user record only when at least one of them has
    ''' changed. Only changed columns are copied, and the record is added to the caller's script
    ''' instead of being saved on its own. Errors are logged and not rethrown, so the item itself is
    ''' still saved.
    ''' </summary>
    Protected Overridable Sub SavePersonnelSalutations(ByVal DBS As DBScript)

        Try
            Dim PersonnelLetterSalutation1PropertyName As String = GetPersonnelLetterSalutationPropertyName(SalutationType.Letter)
            Dim PersonnelLetterSalutation2PropertyName As String = GetPersonnelLetterSalutationPropertyName(SalutationType.Email)

            If Properties.Exists(PersonnelLetterSalutation1PropertyName) OrElse Properties.Exists(PersonnelLetterSalutation2PropertyName) Then
                Dim PersonnelLetterSalutation1Property As BusinessProperty = Properties(PersonnelLetterSalutation1PropertyName)
                Dim PersonnelLetterSalutation2Property As BusinessProperty = Properties(PersonnelLetterSalutation2PropertyName)

                If PersonnelLetterSalutation1Property.HasChanged OrElse PersonnelLetterSalutation2Property.HasChanged Then
                    Dim PersonnelSalutation As BusinessItem = GetPersonnelSalutation()

                    If PersonnelSalutation IsNot Nothing Then

                        Try

                            If PersonnelLetterSalutation1Property.HasChanged Then PersonnelSalutation.Properties("PersonnelSalutation_LetterSalutation1").Value = PersonnelLetterSalutation1Property.Value
                            If PersonnelLetterSalutation2Property.HasChanged Then PersonnelSalutation.Properties("PersonnelSalutation_LetterSalutation2").Value = PersonnelLetterSalutation2Property.Value

                            PersonnelSalutation.SaveAndCloseToDBScript(DBS, False)

                        Finally

                            ' The record is closed even when copying or queuing it fails, so no
                            ' open item is left behind.
                            If PersonnelSalutation IsNot Nothing Then

                                PersonnelSalutation.Close()
                                PersonnelSalutation = Nothing

                            End If

                        End Try

                    End If

                End If

            End If

        Catch e As Exception
            Portal.Trace.Log(e, Me)
        End Try

    End Sub

    ''' <summary>
    ''' Returns the per-user salutation record for this item: a new one when the item is unsaved or
    ''' has no row yet, otherwise the existing row opened by its ID. On error the partly built item
    ''' is closed and Nothing is returned, which the caller treats as nothing to save.
    ''' </summary>
    Private Function GetPersonnelSalutation() As BusinessItem

        Dim PersonnelSalutation As BusinessItem = Nothing

        Try

            If ID = 0 Then
                PersonnelSalutation = CreateItem("9cb1db70-b923-40e8-a7e8-b013826595c9", False)
                PersonnelSalutation.Properties("PersonnelSalutation_Personnel_ID").Value = Portal.User.ID
                ' An unsaved item has no ID yet, so the link is a ResolveID on the item's
                ' UniqueId, to be resolved when the shared script runs.
                PersonnelSalutation.Properties("PersonnelSalutation_Item_ID").Value = New ResolveID(UniqueId)
            Else
                Dim PersonnelSalutationID As Long = 0

                If m_tbPersonnelSalutations IsNot Nothing AndAlso m_tbPersonnelSalutations.RowCount > 0 Then
                    PersonnelSalutationID = CLng(m_tbPersonnelSalutations.GetValue(0, "PersonnelSalutation_ID"))
                End If

                If PersonnelSalutationID = 0 Then
                    PersonnelSalutation = CreateItem("9cb1db70-b923-40e8-a7e8-b013826595c9", False)
                    PersonnelSalutation.Properties("PersonnelSalutation_Personnel_ID").Value = Portal.User.ID
                    PersonnelSalutation.Properties("PersonnelSalutation_Item_ID").Value = ID
                Else
                    PersonnelSalutation = OpenItem(PersonnelSalutationID, BusinessItem.OpenStyle.Normal, Nothing)
                End If

            End If

        Catch e As Exception
            Portal.Trace.Log(e, Me)
            If PersonnelSalutation IsNot Nothing Then PersonnelSalutation.Close() : PersonnelSalutation = Nothing
        End Try

        Return PersonnelSalutation

    End Function

    ''' <summary>
    ''' Matches by name suffix, so any table prefix (account or contact) finds its own salutation
    ''' field.
    ''' </summary>
    Protected Overridable Function FindSalutationProperty() As BusinessProperty
        Return FindProperty("_Salutation")
    End Function

    ''' <summary>
    ''' Maps the letter type to the "_LetterSalutation1" field and email to "_LetterSalutation2";
    ''' any other type returns Nothing, which callers treat as no stored salutation.
    ''' </summary>
    Protected Overridable Function FindLetterSalutationProperty(ByVal Salutation As SalutationType) As BusinessProperty

        Select Case Salutation

            Case SalutationType.Letter
                Return FindProperty("_LetterSalutation1")

            Case SalutationType.Email
                Return FindProperty("_LetterSalutation2")

        End Select

    End Function

    ''' <summary>
    ''' These names are what AddSalutationProperties registers and what the load, fill and save
    ''' methods look up, so all of them must agree.
    ''' </summary>
    Public Overrides Function GetPersonnelLetterSalutationPropertyName(ByVal Salutation As SalutationType) As String

        Select Case Salutation

            Case SalutationType.Letter
                Return "Runtime_PersonnelLetterSalutation"

            Case SalutationType.Email
                Return "Runtime_PersonnelEmailSalutation"

        End Select

    End Function

    ''' <summary>
    ''' Opens the map query in the shell's default handler for the URI, in a normal window.
    ''' </summary>
    <CallableAction(BusinessObjects.CallableActionMode.None)>
    Public Sub ShowAddress()

        Dim googleMapsHttpQueryService As New GoogleMapsHttpQueryService(Portal)
        Dim uriString As String = googleMapsHttpQueryService.GetGoogleMapsHttpQueryString(Me, GetGoogleMapsQueryProperties())

        Process.Start(New ProcessStartInfo(uriString) With {.UseShellExecute = True, .WindowStyle = ProcessWindowStyle.Normal})

    End Sub

    ''' <summary>
    ''' Field names without a table prefix, passed to the query service together with this item.
    ''' </summary>
    Protected Overridable Overloads Function GetGoogleMapsQueryProperties() As String()
        Return {"Street", "PostalCode", "City", "State", "Country_Dimension_ID"}
    End Function

    ''' <summary>
    ''' Shows possible duplicates of an unsaved record in the host's history and removes entries
    ''' that no longer match. Example: with the list at {5, 7} and the query returning 7 and 9, 7 is
    ''' kept, 9 is added and 5 is removed from the list and the history, which leaves {7, 9}.
    ''' </summary>
    Protected Overloads Sub CheckDuplicates(ByVal sender As BusinessProperty)

        Try

            ' Hidden items do not run the check, since the result is only shown in the host.
            If Not Visible Then Exit Sub

            Dim SQLToExecute As String = ""

            ' An Account_ID property marks an account; anything else uses the contact template.
            If Properties.Exists("Account_ID") Then
                SQLToExecute = ReplaceSQL("[{SQLTemplate.Accounts.CheckDuplicates}]", True, Nothing, False)
            Else
                SQLToExecute = ReplaceSQL("[{SQLTemplate.AccountsContacts.CheckDuplicates}]", True, Nothing, False)
            End If

            If SQLToExecute = "" Then Exit Sub

            ' The query runs only if its text mentions the changed property (case-insensitive), so
            ' edits to fields the template does not use cost no database call.
            If InStr(SQLToExecute, sender.Name, CompareMethod.Text) > 0 Then

                Dim oldIds As New List(Of Long)
                ' oldIds starts as a copy of every known duplicate; each ID found again is taken
                ' out, so what is left at the end has disappeared.
                oldIds.AddRange(m_DuplicatesIDs)

                Dim tbDuplicates As OblaTec.BW2Browser.Tools.Table = Portal.GetTableNoCacheUpdate(SQLToExecute)

                If Not tbDuplicates Is Nothing Then

                    Dim CaptionPrefix As String = GetCaptionByKey("ContactDoubletCheckPrefix")

                    For i As Integer = 0 To tbDuplicates.RowCount - 1

                        ' The template is expected to return the ID in column 0 and a display
                        ' caption in column 1.
                        Dim DuplicateID As Long = CLng(tbDuplicates.GetValue(i, 0))
                        Dim DuplicateCaption As String = CStr(tbDuplicates.GetValue(i, 1))

                        ' Excludes the record itself from its own duplicate list when it has an
                        ' ID.
                        If ID = 0 OrElse DuplicateID <> ID Then

                            If m_DuplicatesIDs.Contains(DuplicateID) Then
                                oldIds.Remove(DuplicateID)
                            Else
                                m_DuplicatesIDs.Add(DuplicateID)
                            End If

                            ' Called for every match, including ones already shown, each keyed by
                            ' the duplicate's ID so the entry can be removed later.
                            Host.AddHistoryEntry(CStr(DuplicateID), CaptionPrefix & DuplicateCaption, "msgbox1", DuplicateID, "", False, 0, 0)

                        End If

                    Next

                End If

                For Each oldId In oldIds

                    m_DuplicatesIDs.Remove(oldId)

                    Host.RemoveHistoryEntry(CStr(oldId))

                Next

            End If

        Catch e As Exception
            Portal.Trace.Log(e, Me)
        End Try

    End Sub

    ''' <summary>
    ''' Builds the fallback text of the "MailingAddressText" property, if present. Accounts take all
    ''' fields from their own properties. Contacts with a resolved account read the account's
    ''' address from the database and add their own name and language. Otherwise the info stays
    ''' empty.
    ''' </summary>
    Protected Overridable Sub FillStandardMailingAddress()

        Dim MailingAddressTextPropertyName As String = "MailingAddressText"
        Dim MailingAddressTextProperty As BusinessProperty = FindProperty(MailingAddressTextPropertyName)

        If MailingAddressTextProperty IsNot Nothing Then

            Dim MailingAddressInfo As New MailingAddressInfo

            If Properties.Exists("Account_ID") Then

                MailingAddressInfo.Salutation = CStr(Properties("Account_Salutation").Value)
                MailingAddressInfo.Title = CStr(Properties("Account_Title").Value)
                MailingAddressInfo.FirstName = CStr(Properties("Account_FirstName").Value)
                MailingAddressInfo.MiddleName = CStr(Properties("Account_MiddleName").Value)
                MailingAddressInfo.LastName = CStr(Properties("Account_LastName").Value)
                MailingAddressInfo.AddressLine1 = CStr(Properties("Account_AddressLine1").Value)
                MailingAddressInfo.AddressLine2 = CStr(Properties("Account_AddressLine2").Value)
                MailingAddressInfo.Street = CStr(Properties("Account_Street").Value)
                MailingAddressInfo.HouseNumber = CStr(Properties("Account_HouseNumber").Value)
                MailingAddressInfo.POBox = CStr(Properties("Account_POBox").Value)
                MailingAddressInfo.PostalCode = CStr(Properties("Account_PostalCode").Value)
                MailingAddressInfo.City = CStr(Properties("Account_City").Value)
                MailingAddressInfo.CountryID = CLng(Properties("Account_Country_Dimension_ID").Value)
                MailingAddressInfo.LanguageID = CLng(Properties("Account_Language_Dimension_ID").Value)
                MailingAddressInfo.POBox_PostalCode = CStr(Properties("Account_POBox_PostalCode").Value)
                MailingAddressInfo.POBox_City = CStr(Properties("Account_POBox_City").Value)
                MailingAddressInfo.IsIndividualAccount = CBool(Properties("Account_IsIndividualAccount").Value)

            ElseIf TypeOf Properties("AccountContact_Account_ID").Value Is ResolveID = False Then

                Dim AccountID As Long = CLng(Properties("AccountContact_Account_ID").Value)
                Dim tbAccountAddress As OblaTec.BW2Browser.Tools.Table
                Dim AccountProperties As String = "Account_Salutation, Account_Title, Account_FirstName, Account_MiddleName, Account_LastName, Account_Addressline1, Account_Addressline2, Account_Street, " & " Account_HouseNumber, Account_POBox, Account_Postalcode, Account_City, Account_POBox_Postalcode, Account_POBox_City, Account_Country_Dimension_ID, Account_Language_Dimension_ID, Account_IsIndividualAccount "
                ' The account ID is a Long, so it goes directly into the SQL text; if no row comes
                ' back the info stays empty.
                tbAccountAddress = GetTable("SELECT " & AccountProperties & " FROM terpAccounts WHERE Account_ID=" & AccountID)

                If tbAccountAddress IsNot Nothing AndAlso tbAccountAddress.RowCount > 0 Then

                    MailingAddressInfo.Salutation = CStr(tbAccountAddress.GetValue(0, "Account_Salutation"))
                    MailingAddressInfo.Title = CStr(tbAccountAddress.GetValue(0, "Account_Title"))
                    MailingAddressInfo.FirstName = CStr(tbAccountAddress.GetValue(0, "Account_FirstName"))
                    MailingAddressInfo.MiddleName = CStr(tbAccountAddress.GetValue(0, "Account_MiddleName"))
                    MailingAddressInfo.LastName = CStr(tbAccountAddress.GetValue(0, "Account_LastName"))
                    MailingAddressInfo.AddressLine1 = CStr(tbAccountAddress.GetValue(0, "Account_AddressLine1"))
                    MailingAddressInfo.AddressLine2 = CStr(tbAccountAddress.GetValue(0, "Account_AddressLine2"))
                    MailingAddressInfo.Street = CStr(tbAccountAddress.GetValue(0, "Account_Street"))
                    MailingAddressInfo.HouseNumber = CStr(tbAccountAddress.GetValue(0, "Account_HouseNumber"))
                    MailingAddressInfo.POBox = CStr(tbAccountAddress.GetValue(0, "Account_POBox"))
                    MailingAddressInfo.PostalCode = CStr(tbAccountAddress.GetValue(0, "Account_PostalCode"))
                    MailingAddressInfo.City = CStr(tbAccountAddress.GetValue(0, "Account_City"))
                    MailingAddressInfo.CountryID = CLng(tbAccountAddress.GetValue(0, "Account_Country_Dimension_ID"))
                    MailingAddressInfo.LanguageID = CLng(tbAccountAddress.GetValue(0, "Account_Language_Dimension_ID"))
                    MailingAddressInfo.POBox_PostalCode = CStr(tbAccountAddress.GetValue(0, "Account_POBox_PostalCode"))
                    MailingAddressInfo.POBox_City = CStr(tbAccountAddress.GetValue(0, "Account_POBox_City"))
                    MailingAddressInfo.IsIndividualAccount = CBool(tbAccountAddress.GetValue(0, "Account_IsIndividualAccount"))
                    ' Marks the info as an account address with a contact, whose name fields
                    ' follow from this item's own properties.
                    MailingAddressInfo.HasContact = True

                    MailingAddressInfo.ContactSalutation = CStr(Properties("AccountContact_Salutation").Value)
                    MailingAddressInfo.ContactTitle = CStr(Properties("AccountContact_Title").Value)
                    MailingAddressInfo.ContactFirstName = CStr(Properties("AccountContact_FirstName").Value)
                    MailingAddressInfo.ContactMiddleName = CStr(Properties("AccountContact_MiddleName").Value)
                    MailingAddressInfo.ContactLastName = CStr(Properties("AccountContact_LastName").Value)
                    MailingAddressInfo.ContactLanguageID = CLng(Properties("AccountContact_Language_Dimension_ID").Value)

                End If

            End If

            ' Set as a fallback, so a mailing address text the user has entered is not
            ' overwritten.
            MailingAddressTextProperty.FallbackDefaultValue = GetMailingAddress(MailingAddressInfo)

        End If

    End Sub

    ''' <summary>
    ''' Creates a vCard item from a fixed business object GUID and casts it to VCard; it is
    ''' overridable, so subclasses can fill it from their own fields.
    ''' </summary>
    Protected Overridable Function CreateVCard() As VCard
        Return CType(Portal.CurrentInstance.CreateItem("5a978744-4047-446c-b1f8-5fda47e27016", False), VCard)

    End Function

    ''' <summary>
    ''' Asks for a target folder, then opens each related item read-only, saves its vCard there and
    ''' closes both items. Cancelling the dialog does nothing; an exception stops the loop and is
    ''' logged, so files written before it remain.
    ''' </summary>
    <CallableAction(CallableActionMode.None Or CallableActionMode.SharedAction)>
    Public Shared Sub SaveAsVcf(aci As ActionCallerInfo)

        Try

            Dim folderBrowserDialog As New FolderBrowserDialog With {.ShowNewFolderButton = True}
            If folderBrowserDialog.ShowDialog() <> System.Windows.Forms.DialogResult.OK Then Exit Sub
            Dim actionCallerFolder As String = folderBrowserDialog.SelectedPath

            For Each itemId In aci.RelatedItemIDRange

                Dim AccountsContacts As AccountRelatedBase = DirectCast(Portal.CurrentInstance.OpenItem(itemId, OblaTec.BW2Browser.BusinessObjects.BusinessItem.OpenStyle.OpenReadOnly, Nothing), AccountRelatedBase)
                Dim vCardItem As VCard = AccountsContacts.CreateVCard()
                vCardItem.SaveAsVcfFileInFoder(actionCallerFolder)
                vCardItem.Close()
                AccountsContacts.Close()

            Next

        Catch ex As Exception
            Portal.CurrentInstance.Trace.Log(ex, Nothing)
        End Try

    End Sub

    <CallableAction(CallableActionMode.None Or CallableActionMode.SharedAction)>
    Public Shared Sub SendVcfAsAttachment(aci As ActionCallerInfo)

        Try

            ' Only the first related item is used, even when several are selected.
            Dim AccountsContacts As AccountRelatedBase = DirectCast(Portal.CurrentInstance.OpenItem(aci.RelatedItemIDRange.First(), OblaTec.BW2Browser.BusinessObjects.BusinessItem.OpenStyle.OpenReadOnly, Nothing), AccountRelatedBase)
            Dim vCardItem As VCard = AccountsContacts.CreateVCard()

            ' A new GUID-named subfolder of the temp path keeps this export apart from earlier
            ' files with the same name.
            Dim newFolder As String = IO.Path.Combine(AccountsContacts.Portal.TempPath, System.Guid.NewGuid.ToString())
            ' The name is read before the vCard is closed and later becomes the email subject.
            Dim vCardName As String = CStr(vCardItem.Properties("VCard_Name").Value)

            ' The path returned by the save call replaces the folder and is the file attached
            ' below.
            newFolder = vCardItem.SaveAsVcfFileInFoder(newFolder)
            vCardItem.Close()
            AccountsContacts.Close()

            Dim email As BusinessItem = Portal.CurrentInstance.CreateItem(Portal.CurrentInstance.EmailBusinessObjectGUID, False)
            email.Properties("Activity_AssignedTo_Personnel_ID").Value = Portal.CurrentInstance.User.ID
            email.Properties("Activity_Subject").Value = vCardName
            ' The email is saved before the attachment is added and is then shown to the user,
            ' assigned to the current user.
            email.Save()
            email.AddAttachment(newFolder, False, Nothing)
            email.Show()

        Catch ex As Exception
            Portal.CurrentInstance.Trace.Log(ex, Nothing)
        End Try

    End Sub

#End Region

End Class
