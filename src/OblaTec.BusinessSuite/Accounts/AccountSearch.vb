' Runs an account lookup dialog: the user enters name, address and phone criteria, an external
' search provider returns matching accounts, and the dialog compares those values with the parent
' account so chosen ones can be copied back. OnCreate builds the criteria properties and the
' provider list, and changes to Account_SearchProvider activate a provider through
' SetSearchSystem. The search button starts SearchInternal, and the provider's completion event
' fills m_SearchResultsTable and refreshes the result grid. Grid selection rebuilds
' m_MergePropertiesTable, and OK or a double click runs ApplyChanges to copy the checked rows into
' Parent.Properties.
Imports OblaTec.BW2Browser.Forms
Imports OblaTec.BW2Browser.Forms.Groupbox
Imports OblaTec.BW2Browser.Forms.Label
Imports OblaTec.BW2Browser.Forms.ListBox
Imports OblaTec.BW2Browser.Forms.GridPanel
Imports OblaTec.BW2Browser.Forms.AddressSearchControl
Imports OblaTec.BW2Browser.Controls
Imports OblaTec.BW2Browser.SDK
Imports OblaTec.BW2Browser.Tools
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.GlobalInfo
Imports OblaTec.BW2Browser.Infos
Imports Nortavex.Accounts.Search


Namespace Accounts
Public Class AccountSearch
	Inherits BusinessSuiteBase

	#Region "Types"
	''' <summary>
	''' Stored in the merge table's Status column as its integer value (ValuesEqual = 0, AutoMerged
	''' = 1, MergeConflict = 2).
	''' </summary>
	Protected Enum MergeStatus
		ValuesEqual
		AutoMerged
		MergeConflict
	End Enum
	#End Region

	#Region "Fields"
	''' <summary>
	''' Stays Nothing until the first search completes; each completed search replaces it with a new
	''' table.
	''' </summary>
	Protected m_SearchResultsTable As Table
	''' <summary>
	''' Rebuilt from scratch by FillOutMergeProperties on every result selection or refresh, so
	''' manual check changes are lost when the selection moves.
	''' </summary>
	Protected m_MergePropertiesTable As Table
	''' <summary>
	''' Declared WithEvents so SearchError and SearchInternalComplete follow whichever provider
	''' SetSearchSystem assigns; Nothing while no provider is active.
	''' </summary>
	Private WithEvents m_SearchProvider As AccountsSearchProvider 'The search provider that is used
	Private m_CurrentSearchProviderKey As String 'Saves the key of the current Search-Provider
	Private m_SearchProviders As Dictionary(Of String, AccountsSearchProvider) 'Saves the different search providers
	''' <summary>
	''' The criteria fields: they are created as properties in OnCreate, cleared by ClearButton and
	''' read into the query by SearchInternal.
	''' </summary>
	Private Shared ReadOnly SearchProperyNames As String() = {"Account_LastName", "Account_FirstName", "Account_PostalCode", "Account_City", "Account_Street", "Account_HouseNumber", "Account_Phone"}
	#End Region

  Protected Overrides Sub OnCreate()
    MyBase.OnCreate()

    'Create the properties
    For Each key As String In SearchProperyNames
      Properties.Add(key, BusinessProperty.BusinessPropertyDataTypeEnum.tString, True)
    Next
    ' Scratch property the merge grid edits in place of a row's IsChecked cell; see the
    ' BeforeEditCell and BeforeStopEdit handling.
    Properties.Add("MergedProperties_IsChecked", BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean, True)

    'Initialise the different search providers
    m_SearchProviders = New Dictionary(Of String, AccountsSearchProvider)

    Dim searchChKey As Dictionary(Of String, String) = GetSearchProviders()

    If Not searchChKey Is Nothing Then
      ' Only the "search_ch" key gets a provider; any other key returned here would be skipped
      ' silently.
      For Each searchKey As KeyValuePair(Of String, String) In searchChKey
        Select Case searchKey.Key
          Case "search_ch"
            m_SearchProviders.Add(searchKey.Key, New SearchChProvider(searchKey.Value))
        End Select
      Next
    End If

    ' The selector property is created even with no providers, but then it has no list items and
    ' no value, so no provider becomes active and searching does nothing.
    Dim providerProperty As BusinessProperty = Properties.Add("Account_SearchProvider", BusinessProperty.BusinessPropertyDataTypeEnum.tString, True)
    If m_SearchProviders.Count > 0 Then
      Dim items As New OblaTec.BW2Browser.Tools.ListItems(True)
      For i As Integer = 0 To m_SearchProviders.Count - 1
        items.Add(m_SearchProviders.Keys(i), m_SearchProviders.Values(i).Caption)
      Next
      providerProperty.ListItems = items

      ' The first registered provider is the fallback; a saved user setting replaces it only if
      ' that key is still present in m_SearchProviders.
      Dim defaultProvider As String = m_SearchProviders.Keys(0)

			Dim searchProviderSetting As String = Nothing
			' A failure reading the user setting is swallowed, which leaves the fallback provider
			' in place.
			Try
				If UserSettings.KeyExists("AccountSearchProvider") Then
					searchProviderSetting = UserSettings.GetString("AccountSearchProvider")
				End If
			Catch
			End Try

      If Not String.IsNullOrEmpty(searchProviderSetting) AndAlso m_SearchProviders.ContainsKey(searchProviderSetting) Then
        defaultProvider = searchProviderSetting
      End If

      ' OnPropertyChanged reacts to this property by calling SetSearchSystem, which is where a
      ' provider is actually initialised.
      providerProperty.Value = defaultProvider
    End If
  End Sub

  Protected Overrides Sub OnDispose()
    MyBase.OnDispose()
   
    ' Every provider in the dictionary is disposed below, the active one included, so the active
    ' reference is dropped first.
    m_SearchProvider = Nothing

    For Each key As KeyValuePair(Of String, AccountsSearchProvider) In m_SearchProviders
      If Not key.Value Is Nothing Then key.Value.Dispose()
    Next
  End Sub

  Protected Overrides Sub OnControlEvent(ByVal sender As OblaTec.BW2Browser.Forms.Control, ByVal e As OblaTec.BW2Browser.Forms.ControlEventArg)
    MyBase.OnControlEvent(sender, e)

    ' Events the base class already handled are ignored; the rest are dispatched by control name
    ' and then event name.
    If Not e.Handled Then
      If sender.Name = "OkButton" Then
        If e.Name = "Click" Then
          ' Changes are applied before DialogResult is set so the parent already holds the merged
          ' values when the dialog closes.
          ApplyChanges()
          DialogResult = OblaTec.BW2Browser.BusinessObjects.BusinessItem.BW2DialogResult.OK
        End If
      ElseIf sender.Name = "ClearButton" Then
        If e.Name = "Click" Then
          ' Before the first search m_SearchResultsTable is Nothing, so Clear throws and the catch
          ' ends the step; the criteria properties above have already been cleared by then.
          Try
            For Each key As String In SearchProperyNames
              Properties(key).Value = Nothing
            Next
            m_SearchResultsTable.Clear()
            CType(Host.Control("TGSearchResult"), OblaTec.BW2Browser.Controls.TreeGrid).RefreshData()
          Catch
          End Try
        End If
      ElseIf sender.Name = "ButtonSearch" Then
        If e.Name = "Click" Then
          SearchInternal()
        End If
      ElseIf sender.Name = "TGSearchResult" Then
        If e.Name = "RefreshingData" Then
					Dim refreshTg As TreeGrid.RefreshingData = CType(e, TreeGrid.RefreshingData)
					' On the first grid refresh there are no results yet, so a search is started
					' instead; it does nothing if no provider is active or every criteria field is
					' empty.
					If m_SearchResultsTable Is Nothing Then
						SearchInternal()
					Else
						refreshTg.Table = m_SearchResultsTable
					End If
        ElseIf e.Name = "SelectionChanged" OrElse e.Name = "AfterRefreshingData" Then
          FillOutMergeProperties()
          Host.Control("TGMergeProperties").RefreshData()
        ElseIf TypeOf e Is TreeGrid.DoubleClickRow Then
          e.Handled = True
          ApplyChanges()
          DialogResult = OblaTec.BW2Browser.BusinessObjects.BusinessItem.BW2DialogResult.OK
        End If
      ElseIf sender.Name = "TGMergeProperties" Then
        If e.Name = "RefreshingData" Then
					Dim refreshTg As TreeGrid.RefreshingData = CType(e, TreeGrid.RefreshingData)
					' Built lazily when the merge grid refreshes before any selection event has
					' filled it.
					If m_MergePropertiesTable Is Nothing Then
						FillOutMergeProperties()
          End If
					refreshTg.Table = m_MergePropertiesTable
        ElseIf e.Name = "BeforeEditCell" Then
          Dim v = CType(e, TreeGrid.BeforeEditCell)
          ' The row's IsChecked is copied into the scratch boolean property, and the grid edits
          ' that property rather than the cell.
          Dim check As Boolean = CBool(CType(sender, TreeGrid).InnerTable.GetValue(v.RowIndex, "IsChecked"))
          Properties("MergedProperties_IsChecked").Value = check
          v.EditProperty = Properties("MergedProperties_IsChecked")
          v.Handled = True
        ElseIf e.Name = "BeforeStopEdit" Then
          Dim v = CType(e, TreeGrid.BeforeStopEdit)
          ' Writes the edited flag back into the grid's table, then clears EditProperty so the
          ' scratch property is no longer bound to that row.
          CType(sender, TreeGrid).InnerTable.SetValue(v.RowIndex, "IsChecked", CBool(Properties("MergedProperties_IsChecked").Value)) 'Also change inner table
          CType(sender, TreeGrid).RefreshData()
          v.EditProperty = Nothing
          v.Handled = True
        End If
      End If
    End If
  End Sub

  ''' <summary>
  ''' Each merge row pairs a search-result column (Item1) with a parent account property (Item2); a
  ''' Nothing Item1 still lists the parent field but gives it an empty provider value. Rows are only
  ''' created when results exist, otherwise the table has columns and no rows.
  ''' </summary>
  Protected Overridable Sub FillOutMergeProperties()
    m_MergePropertiesTable = New Table()
    m_MergePropertiesTable.Columns.Add("MergedProperties_ID", DataTypeEnum.tInteger)
    m_MergePropertiesTable.Columns.Add("MergedProperties_BOID", DataTypeEnum.tInteger)
    m_MergePropertiesTable.Columns.Add("IsChecked", DataTypeEnum.tBoolean)
    m_MergePropertiesTable.Columns.Add("Status", DataTypeEnum.tString)
    m_MergePropertiesTable.Columns.Add("PropertyName", DataTypeEnum.tString)
    m_MergePropertiesTable.Columns.Add("PropertyNameTranslation", DataTypeEnum.tString)
    m_MergePropertiesTable.Columns.Add("PropertyValue", DataTypeEnum.tString)
    m_MergePropertiesTable.Columns.Add("SearchProviderValue", DataTypeEnum.tString)

    If Not m_SearchResultsTable Is Nothing Then
      If m_SearchResultsTable.RowCount > 0 Then
        Dim mergableProperties As New List(Of (String, String))

        mergableProperties.Add(("Account_LastName", "Account_LastName"))

        ' For non-individual accounts the first name is listed but has no source value, so it is
        ' never auto-filled.
        If Parent.Properties("Account_IsIndividualAccount").ValueAsBoolean Then
          mergableProperties.Add(("Account_FirstName", "Account_FirstName"))
        Else
          mergableProperties.Add((Nothing, "Account_FirstName"))
        End If

        mergableProperties.Add(("Account_PostalCode", "Account_PostalCode"))
        mergableProperties.Add(("Account_City", "Account_City"))
        mergableProperties.Add(("Account_Street", "Account_Street"))
        mergableProperties.Add(("Account_HouseNumber", "Account_HouseNumber"))
        mergableProperties.Add((Nothing, "Account_AddressLine1"))
        mergableProperties.Add((Nothing, "Account_AddressLine2"))

        ' The provider's typed phone slots decide the mapping: if Account_Phone1Type is "Mobile",
        ' Phone1 feeds Account_Mobile1; if not, Phone2 is checked; if neither, Mobile1 gets no
        ' source.
        If CStr(m_SearchResultsTable.GetValue("Account_Phone1Type")) = "Mobile" Then
          mergableProperties.Add(("Account_Phone1", "Account_Mobile1"))
        ElseIf CStr(m_SearchResultsTable.GetValue("Account_Phone2Type")) = "Mobile" Then
          mergableProperties.Add(("Account_Phone2", "Account_Mobile1"))
        Else
          mergableProperties.Add((Nothing, "Account_Mobile1"))
        End If

        ' Individual accounts take the main search phone into Account_Phone2 and a fax into
        ' Account_Fax2; other accounts use Account_Phone1 and Account_Fax1 instead.
        If Parent.Properties("Account_IsIndividualAccount").ValueAsBoolean Then
          mergableProperties.Add((Nothing, "Account_Phone1"))
          mergableProperties.Add(("Account_Phone", "Account_Phone2"))

          mergableProperties.Add((Nothing, "Account_Fax1"))
          If CStr(m_SearchResultsTable.GetValue("Account_Phone1Type")) = "Fax" Then
            mergableProperties.Add(("Account_Phone1", "Account_Fax2"))
          ElseIf CStr(m_SearchResultsTable.GetValue("Account_Phone2Type")) = "Fax" Then
            mergableProperties.Add(("Account_Phone2", "Account_Fax2"))
          Else
            mergableProperties.Add((Nothing, "Account_Fax2"))
          End If
        Else
          mergableProperties.Add(("Account_Phone", "Account_Phone1"))
          mergableProperties.Add((Nothing, "Account_Phone2"))

          If CStr(m_SearchResultsTable.GetValue("Account_Phone1Type")) = "Fax" Then
            mergableProperties.Add(("Account_Phone1", "Account_Fax1"))
          ElseIf CStr(m_SearchResultsTable.GetValue("Account_Phone2Type")) = "Fax" Then
            mergableProperties.Add(("Account_Phone2", "Account_Fax1"))
          Else
            mergableProperties.Add((Nothing, "Account_Fax1"))
          End If
          mergableProperties.Add((Nothing, "Account_Fax2"))
        End If

        mergableProperties.Add(("Account_Email", "Account_Email1"))
        mergableProperties.Add(("Account_Homepage", "Account_Website1"))

        ' Rows.Add with a count creates every row at once, so the loop below fills rows 0 to Count
        ' - 1 by index.
        m_MergePropertiesTable.Rows.Add(mergableProperties.Count)
        For i As Integer = 0 To mergableProperties.Count - 1
          m_MergePropertiesTable.SetValue(i, "MergedProperties_BOID", BusinessObject.ID)
          m_MergePropertiesTable.SetValue(i, "PropertyName", mergableProperties(i).Item2)
          m_MergePropertiesTable.SetValue(i, "PropertyNameTranslation", Portal.Translation.GetFieldCurrentCaption(mergableProperties(i).Item2))
          Dim localValue As String = CStr(Parent.Properties(mergableProperties(i).Item2).Value)
          Dim searchProviderValue As String
					If (Not mergableProperties(i).Item1 Is Nothing) Then
						searchProviderValue = CStr(m_SearchResultsTable.GetValue(mergableProperties(i).Item1))
					Else
						searchProviderValue = Nothing
          End If


          m_MergePropertiesTable.SetValue(i, "PropertyValue", localValue)
          m_MergePropertiesTable.SetValue(i, "SearchProviderValue", searchProviderValue)

          Dim status As MergeStatus = AccountSearch.MergeStatus.MergeConflict
          Dim isChecked As Boolean = True

          ' AndAlso binds tighter than OrElse, so a row is equal when both values are empty
          ' (Nothing and "" count alike) or when a case-sensitive compare matches. Examples:
          ' "Bern"/"Bern" is equal and unchecked; ""/"Zurich" is AutoMerged and checked;
          ' "Basel"/"" is a conflict left unchecked; "Basel"/"Bern" is a conflict that stays
          ' checked, so it overwrites by default.
          If String.IsNullOrEmpty(localValue) AndAlso String.IsNullOrEmpty(searchProviderValue) OrElse String.Compare(localValue, searchProviderValue) = 0 Then
            status = AccountSearch.MergeStatus.ValuesEqual
            isChecked = False
          ElseIf String.IsNullOrEmpty(localValue) Then
            status = AccountSearch.MergeStatus.AutoMerged
          ElseIf String.IsNullOrEmpty(searchProviderValue) Then
            isChecked = False
          End If

          ' The enum's integer value goes into the string-typed Status column.
          m_MergePropertiesTable.SetValue(i, "Status", CInt(status))
          m_MergePropertiesTable.SetValue(i, "IsChecked", isChecked)
        Next
      End If
    End If
  End Sub

  ''' <summary>
  ''' For every checked row the provider value replaces the parent property; if the user checks a
  ''' row whose provider value is empty, that empty value is written as well.
  ''' </summary>
  Protected Overridable Sub ApplyChanges()
    If Not m_MergePropertiesTable Is Nothing Then
      For i As Integer = 0 To m_MergePropertiesTable.RowCount - 1
        If CBool(m_MergePropertiesTable.GetValue(i, "IsChecked")) Then
          Dim target As String = CStr(m_MergePropertiesTable.GetValue(i, "PropertyName"))
          Dim sourceValue As String = CStr(m_MergePropertiesTable.GetValue(i, "SearchProviderValue"))
          Parent.Properties(target).Value = sourceValue
        End If
      Next
    End If
  End Sub

  Private Sub SearchInternal()
    If Not m_SearchProvider Is Nothing Then
      ' Any running search is cancelled first, so only the newest query can raise the completion
      ' event.
      m_SearchProvider.CancelSearch()

      ' This entry carries the query criteria, not results; results arrive later through the
      ' OnSearchComplete handler.
      Dim foundAccounts As New AccountEntry() With {
        .LastName = Properties("Account_LastName").ValueAsString,
        .FirstName = Properties("Account_FirstName").ValueAsString,
        .PostalCode = Properties("Account_PostalCode").ValueAsString,
        .City = Properties("Account_City").ValueAsString,
        .Street = Properties("Account_Street").ValueAsString,
        .HouseNumber = Properties("Account_HouseNumber").ValueAsString,
        .Phone = Properties("Account_Phone").ValueAsString
      }

      ' A query with every field empty is not sent to the provider, and the previous results are
      ' kept.
      If Not foundAccounts.IsSearchFieldsEmpty() Then
        m_SearchProvider.SetAccountSearchData(foundAccounts)

        m_SearchProvider.PerformSearch()
      End If
    End If
  End Sub

  Private Sub SearchError(ByVal sender As Object, ByVal e As Nortavex.Accounts.Search.AccountsSearchErrorEventArgs) Handles m_SearchProvider.OnSearchError
    ' The caption is used as a format string; a translatable error code takes priority over the
    ' provider's raw message.
    Dim text As String = GetCaptionByKey("AddressSearchError")
    If Portal.Translation.ContainsTranslation(e.Code) Then
      text = String.Format(text, GetCaptionByKey(e.Code))
    Else
      text = String.Format(text, e.Message)
    End If
    MsgBox(text, "Prime", MessageBoxStyle.Critical)
  End Sub

  Private Sub SearchInternalComplete(ByVal sender As Object, ByVal e As EventArgs) Handles m_SearchProvider.OnSearchComplete
    ' A fresh table is built on every completion and assigned to the field before it is filled, so
    ' other code never sees a mix of old and new results.
    Dim outTable As New Table()
    outTable.Columns.Add("Account_LastName", DataTypeEnum.tString)
    outTable.Columns.Add("Account_FirstName", DataTypeEnum.tString)
    outTable.Columns.Add("Account_PostalCode", DataTypeEnum.tString)
    outTable.Columns.Add("Account_City", DataTypeEnum.tString)
    outTable.Columns.Add("Account_Street", DataTypeEnum.tString)
    outTable.Columns.Add("Account_HouseNumber", DataTypeEnum.tString)
    outTable.Columns.Add("Account_Phone", DataTypeEnum.tString)
    outTable.Columns.Add("Account_Phone1Type", DataTypeEnum.tString)
    outTable.Columns.Add("Account_Phone1", DataTypeEnum.tString)
    outTable.Columns.Add("Account_Phone2Type", DataTypeEnum.tString)
    outTable.Columns.Add("Account_Phone2", DataTypeEnum.tString)
    outTable.Columns.Add("Account_Email", DataTypeEnum.tString)
    outTable.Columns.Add("Account_Homepage", DataTypeEnum.tString)

    m_SearchResultsTable = outTable

    For i As Integer = 0 To m_SearchProvider.FoundAccounts.Count - 1
      outTable.Rows.Add(1)
      outTable.SetValue(i, "Account_LastName", m_SearchProvider.FoundAccounts(i).LastName)
      outTable.SetValue(i, "Account_FirstName", m_SearchProvider.FoundAccounts(i).FirstName)
      outTable.SetValue(i, "Account_PostalCode", m_SearchProvider.FoundAccounts(i).PostalCode)
      outTable.SetValue(i, "Account_City", m_SearchProvider.FoundAccounts(i).City)
      outTable.SetValue(i, "Account_Street", m_SearchProvider.FoundAccounts(i).Street)
      outTable.SetValue(i, "Account_HouseNumber", m_SearchProvider.FoundAccounts(i).HouseNumber)
      outTable.SetValue(i, "Account_Phone", m_SearchProvider.FoundAccounts(i).Phone)
      outTable.SetValue(i, "Account_Phone1Type", m_SearchProvider.FoundAccounts(i).Phone1Type)
      outTable.SetValue(i, "Account_Phone1", m_SearchProvider.FoundAccounts(i).Phone1)
      outTable.SetValue(i, "Account_Phone2Type", m_SearchProvider.FoundAccounts(i).Phone2Type)
      outTable.SetValue(i, "Account_Phone2", m_SearchProvider.FoundAccounts(i).Phone2)
      outTable.SetValue(i, "Account_Email", m_SearchProvider.FoundAccounts(i).Email)
      outTable.SetValue(i, "Account_Homepage", m_SearchProvider.FoundAccounts(i).Homepage)
    Next
    ' m_MergePropertiesTable is not reset here; it is rebuilt when the result grid raises its
    ' refresh or selection events.
    CType(Host.Control("TGSearchResult"), OblaTec.BW2Browser.Controls.TreeGrid).RefreshData()
  End Sub

  ''' <summary>
  ''' Reads the same registry entry that GetSearchProviders uses, so it returns True exactly when a
  ''' search_ch provider would be offered.
  ''' </summary>
  Public Shared Function CheckSearchProviders() As Boolean
    If Not String.IsNullOrEmpty(SearchChKey) Then
      Return True
    End If
    Return False
  End Function

  Public Shared ReadOnly Property SearchChKey() As String
    Get
      ' The entry is read again on every access, not cached.
      Return OblaTec.BW2Browser.Portal.CurrentInstance.RegistryEntry("7506ad77-bdd9-489d-90ab-3dca368b6667")
    End Get
  End Property

  Public Function GetSearchProviders() As Dictionary(Of String, String)
    Dim result As New Dictionary(Of String, String)
    Dim value As String = String.Empty

    value = SearchChKey
    If Not String.IsNullOrEmpty(value) Then
      result.Add("search_ch", value)
    End If


    ' Returns Nothing rather than an empty dictionary, which OnCreate checks for before iterating.
    If result.Count = 0 Then
      Return Nothing
    Else
      Return result
    End If
  End Function

  Private Sub SetSearchSystem(ByVal searchProvider As String)
    ' Reselecting the provider that is already active does nothing, so its results and state are
    ' kept.
    If (m_CurrentSearchProviderKey Is Nothing) OrElse (Not m_CurrentSearchProviderKey.Equals(searchProvider)) Then
      Try
        ' An unknown key throws here and ends in the message box below, and the active provider
        ' stays unchanged; the new provider is initialised before it replaces the active one, and
        ' its key is recorded only afterwards.
        Dim provider As AccountsSearchProvider = m_SearchProviders(searchProvider)
        provider.InitSearchSystem()
        m_SearchProvider = provider
        m_SearchProvider.FoundAccounts.Clear() 'Delete the last search results         
        m_CurrentSearchProviderKey = searchProvider
        ' The phone criterion already entered is reformatted with the new provider's CorrectPhone
        ' rules.
        Properties("Account_Phone").ManagedValue = m_SearchProvider.CorrectPhone(CStr(Properties("Account_Phone").Value))
      Catch ex As Exception
        MsgBox(ex.Message, "Prime", MessageBoxStyle.Critical)
      End Try
    End If
  End Sub

  Protected Overrides Function OnGetObject(key As String) As Object
    ' "Selection" returns the whole results table, not a single selected row.
    If key = "Selection" Then
      Return m_SearchResultsTable
    End If
    Return MyBase.OnGetObject(key)
  End Function

  Protected Overrides Sub OnPropertyValidate(sender As BusinessProperty, ByRef NewValue As Object, ByRef cancel As Boolean)
    MyBase.OnPropertyValidate(sender, NewValue, cancel)

    ' Phone input is normalised by the active provider as it is entered; with no active provider
    ' it is accepted unchanged.
    If sender.Name = "Account_Phone" AndAlso Not m_SearchProvider Is Nothing Then
      NewValue = m_SearchProvider.CorrectPhone(CType(NewValue, String))
    End If
  End Sub

  Protected Overrides Sub OnPropertyChanged(sender As BusinessProperty, OldValue As Object)
    MyBase.OnPropertyChanged(sender, OldValue)

    Select Case sender.Name
      Case "Account_SearchProvider"
        Dim searchProvider As String = CStr(Properties("Account_SearchProvider").Value)
        ' An empty selection leaves the current provider active.
        If Not String.IsNullOrEmpty(searchProvider) Then
          SetSearchSystem(searchProvider)
        End If
    End Select
  End Sub

  Protected Overrides Sub OnHide()
    MyBase.OnHide()

    Try
      ' Saves the active key for OnCreate to restore next time; write failures are swallowed, and
      ' a key that no longer matches a provider is ignored on restore.
      UserSettings.SetValue("AccountSearchProvider", m_CurrentSearchProviderKey)
      UserSettings.Write()
    Catch
    End Try
  End Sub
End Class
End Namespace
