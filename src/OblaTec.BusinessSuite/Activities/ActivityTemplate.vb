' Base class for activity templates, checked when a template is saved. On create, it builds a
' strict list of reminder offsets from the minute values the container's interval provider
' supplies, and makes sure the stored offset is in that list. Before save, it first runs the base
' checks, then rejects a second template with the same selector and language, then checks that the
' privacy dimension matches how the template is assigned. Subclasses reuse the assignment
' properties for their own checks. Option Compare Text makes the placeholder match in
' SetReminderDuration ignore case.
Option Compare Text

Imports OblaTec.BW2Browser.Tools

Namespace Activities
	Public MustInherit Class ActivityTemplate
		Inherits TemplateBase 
		
		''' <summary>
		''' These names serve both as property keys and as SQL column names in the duplicate query
		''' in OnBeforeSave.
		''' </summary>
		Protected Const TemplateSelectorPropertyName As String = "ActivityTemplate_ActivityTemplateSelector_ID"
		Protected Const LanguagePropertyName As String = "ActivityTemplate_Language_Dimension_ID"
		
		Protected Sub New()
			MyBase.New()
		End Sub
		
		Protected Overrides Sub OnCreate()
			MyBase.OnCreate()
			
			'Fill list for reminder field
			With Properties("ActivityTemplate_DateReminder_Offset")
				' False is passed to the ListItems constructor, and EmailTemplate.FillSenderList
				' builds its list the same way.
				Dim DurationListItems As New ListItems(False)
				Dim minutes() As Integer = Nortavex.ContainerFactory.GetItem(Of Nortavex.Business.Common.ITimeIntervalValueProvider)(Nothing).ReminderMinutesBeforeStart.ToArray()
				Common.DateTimeFunctions.AddMinutesToListItems(Me, DurationListItems, minutes)
				.ListItems = DurationListItems
				' The list must be assigned before this call, because SetReminderDuration adds to
				' it. ListStrict is set only afterwards, so a stored offset that is not among the
				' defaults stays a valid choice.
				SetReminderDuration()
				.ListStrict = True
			End With
		End Sub

		Protected Overrides Sub SetReplacementStatements()
			Me.Properties("ActivityTemplate_Replacements").Value = Portal.RegistryEntry("fc705257-cfc0-43e4-a806-abedd3079823")
		End Sub
		
		Protected Overrides Function GetSecurityFieldName() As String
			Return "ActivityTemplate_Private_Dimension_ID"
		End Function

		Protected Overrides Sub OnBeforeSave(ByRef cancel As Boolean)
			MyBase.OnBeforeSave(cancel)
			
			' The check is skipped when an earlier step cancelled or no selector is set (0).
			If Not cancel AndAlso TemplateSelectorId <> 0 Then
				' {0} and {2} are column names, and {1}, {3} and {4} are numbers. A row comes back
				' for each other template with the same selector and language. Example: template
				' 12 with selector 5 and language 3 conflicts with any template whose selector is
				' 5 and language is 3 and whose ID is not 12.
				Dim templateTable As Table = Me.Portal.GetTable(String.Format(
				"SELECT ActivityTemplateSelector_Name" & _
				(vbCrLf & "FROM terpActivitiesTemplates") & _
				(vbCrLf & "JOIN terpActivityTemplatesSelectors ON ActivityTemplateSelector_ID = {0}") & _
				(vbCrLf & "WHERE ActivityTemplateSelector_ID = {1}") & _
				(vbCrLf & "AND {2} = {3}") & _
				(vbCrLf & "AND ActivityTemplate_ID <> {4}"),
				TemplateSelectorPropertyName,
				TemplateSelectorId,
				LanguagePropertyName,
				LanguageId,
				ID))
	
				If templateTable.RowCount > 0 Then
					' The first argument is the message key. Its placeholders are filled by the
					' SetString and SetId calls below.
					Dim ex As New Nortavex.LocalizableException("MultipleActivityTemplatesForLanguage", "Multiple templates with the same language [{LanguageId}] are assigned to the template selector [{selectorName}].")
					ex.LocalizableMessage.SetString("selectorName", templateTable.GetValueAsString(0, "ActivityTemplateSelector_Name"))
					ex.LocalizableMessage.SetId("LanguageId", LanguageId)
					Throw ex
				End If
			End If
			
			' Security is checked only after the duplicate check passed and nothing cancelled,
			' since a duplicate throws before this point.
			If Not cancel Then
				AssertSecurityIsValid(cancel)
			End If
		End Sub

		''' <summary>
		''' Each security dimension maps to a required assignment: private and manager need a
		''' person, team needs a team, and project limits the selector's source group. Cancel is set
		''' before each throw, so a caller that catches the exception still sees a cancelled save.
		''' Any other value passes.
		''' </summary>
		Protected Overridable Sub AssertSecurityIsValid(ByRef cancel As Boolean)
			Dim securityId As Int64 = Properties("ActivityTemplate_Private_Dimension_ID").ValueAsInt64
			
			If securityId = Nortavex.Business.Constants.Common.Dimensions.SecurityPrivate.Id Then
				'Template is private and can only be assigned to the owner oneself
				If Not IsAssignedToPersonnel Then
					cancel = True
					Throw New Nortavex.LocalizableException("ValidationRule_Activity_Private_Dimension_ID")
				End If
			ElseIf securityId = Nortavex.Business.Constants.Common.Dimensions.SecurityManager.Id Then
				If Not IsAssignedToPersonnel Then
					cancel = True
					Throw New Nortavex.LocalizableException("ValidationRule_Activity_AssignedTo_Personnel_ID")
				End If
			ElseIf securityId = Nortavex.Business.Constants.Common.Dimensions.SecurityTeam.Id Then
				If Not IsAssignedToTeam Then
					cancel = True
					Throw New Nortavex.LocalizableException("ValidationRule_Activity_AssignedTo_Team_ID")
				End If
			ElseIf securityId = Nortavex.Business.Constants.Common.Dimensions.SecurityProject.Id Then
				'Activity must have a project
				
				If TemplateSelectorId <> 0 Then
					Dim projectGroupId As Long = CLng(Portal.GetSQLValue("SELECT ActivityTemplateSelector_SourceGroup_BusinessObject_ID FROM terpActivityTemplatesSelectors WHERE ActivityTemplateSelector_ID = " & TemplateSelectorId))
					
					' Example: group 0 passes, as do the Projects and CampaignTargetAccounts
					' groups. Any other group rejects the save.
					If projectGroupId <> 0 AndAlso projectGroupId <> Nortavex.Business.Constants.Projects.Groups.Projects.Id AndAlso projectGroupId <> Nortavex.Business.Constants.Projects.Groups.CampaignTargetAccounts.Id Then
						cancel = True
						Throw New Nortavex.LocalizableException("ValidationRule_Activity_Project_ID")
					End If
				End If
			End If
		End Sub

		Protected Overrides ReadOnly Property TemplateSelectorId As Long
			Get
				Return Properties(TemplateSelectorPropertyName).ValueAsInt64
			End Get
		End Property
		
		Protected ReadOnly Property LanguageId As Long
			Get
				Return Properties(LanguagePropertyName).ValueAsInt64
			End Get
		End Property

		''' <summary>
		''' Either a set ID or a non-empty text value counts as an assignment.
		''' </summary>
		Protected ReadOnly Property IsAssignedToPersonnel As Boolean
			Get
				Return Properties("ActivityTemplate_AssignedTo_Personnel_ID").ValueAsInt64 <> 0 OrElse Not String.IsNullOrEmpty(Properties("ActivityTemplate_AssignedTo_Personnel").ValueAsString)
			End Get
		End Property
		
		Protected ReadOnly Property IsAssignedToTeam As Boolean
			Get
				Return Properties("ActivityTemplate_AssignedTo_Team_ID").ValueAsInt64 <> 0 OrElse Not String.IsNullOrEmpty(Properties("ActivityTemplate_AssignedTo_Team").ValueAsString)
			End Get
		End Property

		'Finds, or adds, the current reminder duration to the list items of the reminder offset property.
		Private Sub SetReminderDuration()
			' The offset is stored in minutes. Example: 90 gives a TimeSpan of 1:30.
			Dim reminderDuration As TimeSpan = TimeSpan.FromMinutes(Properties("ActivityTemplate_DateReminder_Offset").ValueAsInt64)
			Dim i As Integer, ListItems As ListItems = Properties("ActivityTemplate_DateReminder_Offset").ListItems

			For i = 0 To ListItems.Count - 1
				' The method returns early when the key is already listed, so the list never gets
				' a duplicate.
				If CInt(ListItems(i).Key) = CInt(reminderDuration.TotalMinutes) Then Return
			Next
			' A zero or positive offset is shown with its formatted duration.
			If CInt(reminderDuration.TotalMinutes) >= 0 Then
				ListItems.Add(CInt(reminderDuration.TotalMinutes), Common.DateTimeFunctions.FormatTimeSpan(Me, reminderDuration))
			Else
				' A negative offset is shown by putting the formatted absolute duration into the
				' caption's placeholder. Example: -15 formats 15 minutes into the caption, while
				' the key stays -15.
				Dim format As String = GetCaptionByKey("ReminderDurationLater")
				format = Replace(format, "[{Duration}]", Common.DateTimeFunctions.FormatTimeSpan(Me, reminderDuration.Negate()))
				ListItems.Add(CInt(reminderDuration.TotalMinutes), format)
			End If
		End Sub
	End Class
End Namespace
