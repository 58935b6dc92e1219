' Extends the personnel business item with passkey registration buttons, a per-user salutation
' record, mailing-address assembly and bulk activation. OnLayout fetches the auth service from the
' container and keeps it in a field that the click handler reuses later, so layout must run before
' any passkey button is clicked. SetPersonnelSalutations opens or creates a salutation record, and
' when the server reports that record was saved, SalutationCreate copies its texts into runtime
' properties. SetActive and SetInactive first save the calling employee, then pass the selected
' ids to SetEmployeesActive, which adds every change to one transactional script.
Imports OblaTec.BW2Browser
Imports OblaTec.BW2Browser.Forms
Imports OblaTec.BW2Browser.BusinessObjects
Imports Nortavex
Imports Nortavex.BW2Client.Extensions

Namespace Personnels
	Public Class Employee
		Inherits PersonnelBase

		''' <summary>
		''' Assigned in OnLayout and shared with OnControlEvent; it stays Nothing until layout has
		''' run.
		''' </summary>
		Private windowsHelloAuthService As BW2Browser.IWindowsHelloAuthService

		Protected Overrides Sub OnCreate()
			MyBase.OnCreate()

			' Runtime date properties shown on the form; they are filled by OnLayout and by the
			' passkey button handlers.
			Properties.Add("Runtime_PasskeyCreationDate", BusinessProperty.BusinessPropertyDataTypeEnum.tDate, True)
			Properties.Add("Runtime_PasskeyLastUsedDate", BusinessProperty.BusinessPropertyDataTypeEnum.tDate, True)
		End Sub

		Protected Overrides Sub OnLayout()
			MyBase.OnLayout()

			windowsHelloAuthService = ContainerFactory.GetItem(Of BW2Browser.IWindowsHelloAuthService)()
			' A nullable pair: HasValue means a credential exists for this employee, with Item1 as
			' its creation date and Item2 as its last use. Exactly one of the two buttons is
			' disabled, so activating and deleting are offered in turn.
			Dim credentialDates = windowsHelloAuthService.GetCreationAndLastUsedDates(Me.ID)
			If credentialDates.HasValue Then
				Me.Properties("Runtime_PasskeyCreationDate").Value = credentialDates?.Item1
				Me.Properties("Runtime_PasskeyLastUsedDate").Value = credentialDates?.Item2
				Me.Host.Control("ActivatePasskeyButton").Enabled = False
			Else
				Me.Host.Control("DeletePasskeyButton").Enabled = False
			End If
		End Sub

		Protected Overrides Sub OnControlEvent(sender As Forms.Control, e As ControlEventArg)
			MyBase.OnControlEvent(sender, e)
			If e.Name = "Click" Then
				If sender.Name = "ActivatePasskeyButton" Then
					' Only the signed-in user may register a passkey, and only on their own
					' record; unlike deletion, admins get no exception here.
					If Me.ID <> Portal.User.ID Then
						Throw New BW2Global.BW2SecurityException("No activate permission")
					End If
					' Captured on the UI thread before Task.Run, so the later form updates can be
					' marshalled back to it.
					Dim uiScheduler As TaskScheduler = TaskScheduler.FromCurrentSynchronizationContext()
					Task.Run(
						Async Function()
							Try
								' Registration runs off the UI thread; each failure is logged and
								' rethrown as a localized exception, which faults the task and
								' triggers the OnlyOnFaulted continuation.
								Await windowsHelloAuthService.RegisterWindowsHelloAsync()

								' Form properties and controls are touched only through the
								' captured UI scheduler; only the creation date is set, to today,
								' and the last-used date is left as it was.
								Await Task.Factory.StartNew(
									Sub()
										Me.Properties("Runtime_PasskeyCreationDate").Value = Date.Today
										Me.Host.Control("ActivatePasskeyButton").Enabled = False
										Me.Host.Control("DeletePasskeyButton").Enabled = True
									End Sub, Threading.CancellationToken.None, TaskCreationOptions.None, uiScheduler)
							Catch ex As NotSupportedException
								Me.Portal.Trace.Log(ex.Message)
								Throw New LocalizableException("WinHelloNotSupportedError")
							Catch ex As Exception
								Me.Portal.Trace.Log(ex.Message)
								Throw New LocalizableException("UnableRegisterWindowsHello")
							End Try
						End Function).ContinueWith(
							Async Function(t)
								' Hands the faulted task to the interactive layer so the localized
								' error reaches the user; this runs only when the outer task
								' faults.
								Await Me.ExecuteAsInteractiveAsync(Of BW2Browser.IInteractive)(Function(interactive) t)
							End Function, Threading.CancellationToken.None, TaskContinuationOptions.OnlyOnFaulted, TaskScheduler.FromCurrentSynchronizationContext)
				ElseIf sender.Name = "DeletePasskeyButton" Then
					' Deletion is allowed for the record's owner or a user with any of the three
					' admin flags; anyone else gets a security exception.
					If Me.ID = Portal.User.ID OrElse Portal.User.IsAdmin OrElse Portal.User.IsPortalAdministrator OrElse Portal.User.IsPortalSaaSAdministrator Then
						Try
							windowsHelloAuthService.UnRegisterWindowsHello(Me.ID)
							' The dates are cleared and the buttons swapped only after
							' unregistering returns, because an exception jumps straight to the
							' catch.
							Me.Properties("Runtime_PasskeyCreationDate").Value = Nothing
							Me.Properties("Runtime_PasskeyLastUsedDate").Value = Nothing
							Me.Host.Control("ActivatePasskeyButton").Enabled = True
							Me.Host.Control("DeletePasskeyButton").Enabled = False
						Catch ex As Exception
							Me.Portal.Trace.Log(ex.Message)
							Throw New LocalizableException("UnableUnRegisterWindowsHello")
						End Try
					Else
						Throw New BW2Global.BW2SecurityException("No deactivate permission")
					End If
				End If
			End If
		End Sub


		''' <summary>
		''' Opens the salutation record that the current user keeps for this employee, or creates
		''' one if the query finds none, then shows it as a dialog. The lookup matches on object
		''' type, current user and this item, so each user has a separate record per employee. A new
		''' record is prefilled with the user and item ids that SalutationCreate later matches on.
		''' </summary>
		<CallableAction(CallableActionMode.None)>
		Public Sub SetPersonnelSalutations()
			Dim sql As String = "SELECT PersonnelSalutation_ID " & vbCrLf
			sql += " FROM terpPersonnelsSalutations " & vbCrLf
			sql += " WHERE PersonnelSalutation_BOID = " & Portal.CurrentInstance.GetItemIDbyGUID("9cb1db70-b923-40e8-a7e8-b013826595c9") & vbCrLf
			sql += " AND PersonnelSalutation_Personnel_ID = " & Portal.User.ID & vbCrLf
			sql += " AND PersonnelSalutation_Item_ID = " & ID & vbCrLf

			Dim t As Tools.Table = Portal.CurrentInstance.GetTable(sql)
			Dim bi As BusinessItem = Nothing
			If t.RowCount > 0 Then
				' If several rows match, the first row returned is opened.
				bi = Portal.CurrentInstance.OpenItem(t.GetValueAsInt64(0, "PersonnelSalutation_ID"))
			Else
				bi = CreateItem("9cb1db70-b923-40e8-a7e8-b013826595c9", False)
				bi.Properties("PersonnelSalutation_Personnel_ID").Value = Portal.User.ID
				bi.Properties("PersonnelSalutation_Item_ID").Value = Me.ID
			End If
			bi.ShowDialog()
		End Sub

		''' <summary>
		''' Fills the contact names from the employee and, when a company site is linked, the
		''' address fields from that site, then formats the result with the base overload. Without a
		''' site, only the names are set. Exceptions while opening or reading the site are caught
		''' without rethrowing, so whatever fields were already set are still formatted. The site is
		''' closed in Finally if it is still open.
		''' </summary>
		Public Overrides Function GetMailingAddress() As String
			Dim maInfo As New MailingAddressInfo
			maInfo.HasContact = True
			maInfo.ContactFirstName = Me.Properties("Personnel_FirstName").ValueAsString()
			maInfo.ContactLastName = Me.Properties("Personnel_LastName").ValueAsString()

			If Me.Properties("Personnel_CompanySite_ID").Value Is Nothing Then
				Return GetMailingAddress(maInfo)
			End If
			Dim company_site As BusinessItem = Nothing
			Try
				company_site = Portal.CurrentInstance.OpenItem(Me.Properties("Personnel_CompanySite_ID").Value, BusinessItem.OpenStyle.OpenReadOnly)
				If company_site IsNot Nothing Then
					maInfo.LastName = company_site.Properties("CompanySite_LastName").ValueAsString()
					maInfo.AddressLine1 = company_site.Properties("CompanySite_AddressLine1").ValueAsString()
					maInfo.AddressLine2 = company_site.Properties("CompanySite_AddressLine2").ValueAsString()
					maInfo.Street = company_site.Properties("CompanySite_Street").ValueAsString()
					maInfo.POBox = company_site.Properties("CompanySite_POBox").ValueAsString()
					maInfo.PostalCode = company_site.Properties("CompanySite_PostalCode").ValueAsString()
					maInfo.City = company_site.Properties("CompanySite_City").ValueAsString()
					maInfo.CountryID = company_site.Properties("CompanySite_Country_Dimension_ID").ValueAsInt64
				End If
			Catch
			Finally
				If company_site IsNot Nothing AndAlso company_site.IsClosed = False Then
					company_site.Close()
				End If
			End Try

			Return GetMailingAddress(maInfo)
		End Function

		''' <summary>
		''' Opens the employee read-only just long enough to decrypt the mobile password from its
		''' encrypted and salt properties. Returns Nothing if the item does not open. Any exception,
		''' including one from decryption, becomes a security exception that keeps the original as
		''' its inner exception. The item is closed whether or not decryption succeeded.
		''' </summary>
		Public Shared Function RetrieveMobilePassword(p As Portal, employeeId As Int64) As String
			Dim res As String = Nothing

			Dim employeeItem As BusinessSuiteBase = Nothing
			Try
				employeeItem = p.OpenItem(employeeId, BusinessItem.OpenStyle.OpenReadOnly)
				If employeeItem IsNot Nothing Then
					res = employeeItem.DecryptPasswordProperty("Personnel_MobileUser_PasswordEncrypted", "Personnel_MobileUser_PasswordSalt")
				End If
			Catch ex As Exception
				Throw New BW2Global.BW2SecurityException("Failed to retrieve user mobile password: " + ex.Message, ex)
			Finally
				If employeeItem IsNot Nothing Then
					employeeItem.Close()
				End If
			End Try

			Return res
		End Function

		''' <summary>
		''' Created and updated events both lead to SalutationCreate, so the open form shows
		''' salutation changes saved from the dialog.
		''' </summary>
		Protected Overrides Sub OnServerEventItemCreated(ItemID As Long, boi As Infos.BusinessObjectInfo)
			MyBase.OnServerEventItemCreated(ItemID, boi)
			SalutationCreate(ItemID, boi)
		End Sub
		Protected Overrides Sub OnServerEventItemUpdated(ItemID As Long, boi As Infos.BusinessObjectInfo)
			MyBase.OnServerEventItemUpdated(ItemID, boi)
			SalutationCreate(ItemID, boi)
		End Sub
		Private Sub SalutationCreate(ItemID As Long, boi As Infos.BusinessObjectInfo)
			' Acts only while the form is visible and only for salutation objects. The query
			' restricts rows to the current user's record with the saved id, and the texts are
			' copied only if that record points at this employee.
			If Me.Visible AndAlso boi.GUID = "9cb1db70-b923-40e8-a7e8-b013826595c9" Then
				Dim sql As String = "SELECT PersonnelSalutation_Item_ID,PersonnelSalutation_LetterSalutation1,PersonnelSalutation_LetterSalutation2" & vbCrLf
				sql += " FROM terpPersonnelsSalutations " & vbCrLf
				sql += " WHERE PersonnelSalutation_Personnel_ID = " & Portal.User.ID & vbCrLf
				sql += " AND PersonnelSalutation_ID = " & ItemID
				Dim t As Tools.Table = Portal.GetTable(sql)
				If t.RowCount > 0 Then
					If Me.ID = CLng(t.GetValue(0, "PersonnelSalutation_Item_ID")) Then
						Me.Properties("Runtime_PersonnelLetterSalutation").ManagedValue = CStr(t.GetValue(0, "PersonnelSalutation_LetterSalutation1"))
						Me.Properties("Runtime_PersonnelEmailSalutation").ManagedValue = CStr(t.GetValue(0, "PersonnelSalutation_LetterSalutation2"))
					End If
				End If
			End If
		End Sub

		''' <summary>
		''' A shared action over the selected ids; it does nothing without a calling item or with an
		''' empty range.
		''' </summary>
		<CallableAction(CallableActionMode.SharedAction)>
		Public Shared Sub SetActive(aci As ActionCallerInfo)
			Dim callingItem As BusinessItem = aci.GetCallingBusinessItem()
			If callingItem IsNot Nothing AndAlso aci.RelatedItemIDRange.Any() Then
				'Save the calling object, because after this call, it can be deleted (and be checked by its top parent that might be open and unsaved)
				If TypeOf callingItem Is Employee Then
					DirectCast(callingItem, Employee).SaveAndUnlock()
				End If

				Employee.SetEmployeesActive(callingItem.Portal, aci.RelatedItemIDRange, True)
			End If
		End Sub

		<CallableAction(CallableActionMode.SharedAction)>
		Public Shared Sub SetInactive(aci As ActionCallerInfo)
			Dim callingItem As BusinessItem = aci.GetCallingBusinessItem()
			If callingItem IsNot Nothing AndAlso aci.RelatedItemIDRange.Any() Then

				'Save the calling object, because after this call, it can be deleted (and be checked by its top parent that might be open and unsaved)
				If TypeOf callingItem Is Employee Then
					DirectCast(callingItem, Employee).SaveAndUnlock()
				End If

				' Finds selected personnel with an active campaign target whose subscription is
				' pending or confirmed; DISTINCT gives one row per employee. Example: with ids 5
				' and 9 where only 9 is subscribed, one row comes back and the question names
				' employee 9 alone. Answering No, which is also the default, returns before
				' anything is changed.
				Dim sql = "SELECT DISTINCT(CampaignTarget_Personnel_ID)" & vbCrLf &
					"FROM terpCampaignTargets " & vbCrLf &
					"WHERE CampaignTarget_Active = 1" & vbCrLf &
					"AND CampaignTarget_Personnel_ID IN (" & String.Join(", ", aci.RelatedItemIDRange) & ")" & vbCrLf &
					"AND CampaignTarget_SubscriptionStatus IN (" & CInt(Nortavex.Business.CRM.Projects.Campaigns.CampaignTargetSubscriptionStatus.SubscriptionPending) & ", " & CInt(Nortavex.Business.CRM.Projects.Campaigns.CampaignTargetSubscriptionStatus.SubscriptionConfirmed) & ")"
				Dim t = callingItem.Portal.GetTableNoCacheUpdate(sql)
				If t.RowCount > 0 Then
					Dim question = New LocalizableMessage("EmployeeActiveCampaignTargets", "Employee(s) [{employees}] has active campaign subscriptions. Are you sure you want deactivate them?")
					question.SetString("employees", String.Join(",", t.GetTableRows.Select(Function(r) callingItem.Portal.Cache.GetItemTextMedium(r.AsInt64("CampaignTarget_Personnel_ID")))))
					If callingItem.Ask(Of BW2Browser.IInteractive)(YesNoResult.No, LocalizableMessageTranslator.Translate(question)) = YesNoResult.No Then
						Return
					End If
				End If

				'This method can easily be called with about 1'000 ids (F8 on registrants for example ...).
				'A big transaction ok performance wise, but may not work psql (settings).
				Employee.SetEmployeesActive(callingItem.Portal, aci.RelatedItemIDRange, False)
			End If
		End Sub

		''' <summary>
		''' For each id, adds the campaign-target activation change and the Personnel_Active update
		''' to one transactional script, which is executed once after the loop. Each employee item
		''' is closed in Finally even if setting the value or adding it to the script throws.
		''' </summary>
		Private Shared Sub SetEmployeesActive(currentPortal As Portal, ids As IEnumerable(Of Long), isActive As Boolean)
			Dim campaignTargetActivationService = ContainerFactory.GetItem(Of Nortavex.Business.CRM.Projects.Campaigns.ICampaignTargetActivationService)()

			Using ds As Database.DBScript = currentPortal.CreateTransactionalDBScript()
				For Each itemId In ids
					campaignTargetActivationService.SetPersonnelActive(ds, itemId, isActive)

					Dim employeeItem = ds.Portal.OpenItem(itemId)
					Try
						employeeItem.Properties("Personnel_Active").Value = isActive
						employeeItem.SaveAndCloseToDBScript(ds)
					Finally
						BusinessItem.CloseItemIfOpen(employeeItem)
					End Try
				Next
				ds.Execute()
			End Using
		End Sub

	End Class
End Namespace
