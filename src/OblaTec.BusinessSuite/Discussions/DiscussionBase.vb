' Discussions form threads in which every reply stores its parent and the thread's root. A saved
' root pushes its shared context fields down to every row that carries its ID as root. A new
' discussion seeds those fields from the item it was opened from, and Reply copies them into an
' unsaved child. OnSaveInternal propagates a root's changes in the same DBScript and posts update
' events for the replies, and OnLayout locks the copied fields on replies so they change only
' through the root.
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Database
Imports OblaTec.BW2Client.Extensions
Imports OblaTec.BusinessSuite.Activities
Imports OblaTec.BusinessSuite.Discussions
Imports CYRIVO.Client.BrowserExtensions
Imports OblaTec.BusinessSuite.Cases
Imports OblaTec.BW2Global
Imports OblaTec.BusinessSuite.Base

Namespace Discussions
	Public Class DiscussionBase
		Inherits BusinessSuiteBase

		''' <summary>
		''' Defaults apply only to a new item (ID = 0); each TrySetDefaultValue call gets a
		''' semicolon-separated list of candidate property names, from generic to
		''' discussion-specific, and the discussion property to fill.
		''' </summary>
		Protected Overrides Sub OnCreate()

			MyBase.OnCreate()

			If ID = 0 Then
				' The project lookup is restricted by a [{...}] SQL template placeholder rather
				' than literal SQL.
				Properties("Discussion_Project_ID").UserValidationRuleSQL = "([{SQLTemplate.Projects.WhereMember}])"
				TrySetDefaultValue("Personnel_ID;Activity_Personnel_ID;Case_Personnel_ID;Discussion_Personnel_ID", Properties("Discussion_Personnel_ID"))
				TrySetDefaultValue("Account_ID;Activity_Account_ID;Case_Account_ID;Discussion_Account_ID", Properties("Discussion_Account_ID"))
				TrySetDefaultValue("AccountContact_ID;Activity_AccountContact_ID;Case_AccountContact_ID;Discussion_AccountContact_ID", Properties("Discussion_AccountContact_ID"))
				TrySetDefaultValue("PersonnelContact_ID;Activity_PersonnelContact_ID;Discussion_PersonnelContact_ID", Properties("Discussion_PersonnelContact_ID"))
				TrySetDefaultValue("Team_ID;Activity_AssignedTo_Team_ID;Case_AssignedTo_Team_ID;Discussion_Team_ID", Properties("Discussion_Team_ID"))
				TrySetDefaultValue("Project_ID;ProjectTask_Project_ID;Activity_Project_ID;Case_Project_ID;Discussion_Project_ID", Properties("Discussion_Project_ID"))
				TrySetDefaultValue("ProjectTask_ID;Activity_ProjectTask_ID;Case_ProjectTask_ID;", Properties("Discussion_ProjectTask_ID"))
				TrySetDefaultValue("Product_ID;Activity_Product_ID;Case_Product_ID;Discussion_Product_ID", Properties("Discussion_Product_ID"))
				TrySetDefaultValue("ProductVariant_ID;Activity_ProductVariant_ID;Case_ProductVariant_ID;Discussion_ProductVariant_ID", Properties("Discussion_ProductVariant_ID"))
				' The candidates span activities, cases, tasks, documents, notes, websites and
				' sales and purchase documents, so the item link can come from any of these
				' contexts.
				TrySetDefaultValue("Activity_ID;Case_ID;CaseTask_ID;Discussion_ID;Document_ID;Note_ID;Website_ID;WebsiteStructure_ID;WebsiteStructureContent_ID;SalesDocument_ID;PurchaseDocument_ID", Properties("Discussion_Item_ID"))
				' An assignee on a parent activity or case replaces the seeded personnel unless it
				' is zero or the current user; the case check runs second, so it wins if the
				' parent has both.
				If Parent.Properties.Exists("Activity_AssignedTo_Personnel_ID") AndAlso CLng(Parent.Properties("Activity_AssignedTo_Personnel_ID").Value) <> 0 AndAlso CLng(Parent.Properties("Activity_AssignedTo_Personnel_ID").Value) <> Portal.User.ID Then
					Properties("Discussion_Personnel_ID").Value = Parent.Properties("Activity_AssignedTo_Personnel_ID").Value
				End If
				If Parent.Properties.Exists("Case_AssignedTo_Personnel_ID") AndAlso CLng(Parent.Properties("Case_AssignedTo_Personnel_ID").Value) <> 0 AndAlso CLng(Parent.Properties("Case_AssignedTo_Personnel_ID").Value) <> Portal.User.ID Then
					Properties("Discussion_Personnel_ID").Value = Parent.Properties("Case_AssignedTo_Personnel_ID").Value
				End If
			End If
		End Sub

		''' <summary>
		''' Saves first so this discussion's ID can serve as the parent link, then opens an unsaved
		''' reply that inherits the thread's context fields.
		''' </summary>
		<CallableAction(CallableActionMode.None)> Public Overridable Sub Reply()
			Save()
			Dim item As BusinessItem = CreateItem(BusinessObject.GUID, False)
			' A discussion with root 0 is itself the root: replying to root 42 gives root 42 and
			' parent 42, and replying to that reply, ID 57, gives root 42 and parent 57.
			If CLng(Properties("Discussion_Root_Discussion_ID").Value) = 0 Then
				item.Properties("Discussion_Root_Discussion_ID").Value = ID
			Else
				item.Properties("Discussion_Root_Discussion_ID").Value = Properties("Discussion_Root_Discussion_ID").Value
			End If
			item.Properties("Discussion_Parent_Discussion_ID").Value = ID
			item.Properties("Discussion_Item_ID").Value = Properties("Discussion_Item_ID").Value
			item.Properties("Discussion_Account_ID").Value = Properties("Discussion_Account_ID").Value
			item.Properties("Discussion_AccountContact_ID").Value = Properties("Discussion_AccountContact_ID").Value
			item.Properties("Discussion_Project_ID").Value = Properties("Discussion_Project_ID").Value
			item.Properties("Discussion_ProjectTask_ID").Value = Properties("Discussion_ProjectTask_ID").Value
			item.Properties("Discussion_Product_ID").Value = Properties("Discussion_Product_ID").Value
			item.Properties("Discussion_ProductVariant_ID").Value = Properties("Discussion_ProductVariant_ID").Value
			item.Properties("Discussion_Personnel_ID").Value = Properties("Discussion_Personnel_ID").Value
			item.Properties("Discussion_Team_ID").Value = Properties("Discussion_Team_ID").Value
			item.Properties("Discussion_PersonnelContact_ID").Value = Properties("Discussion_PersonnelContact_ID").Value
			item.Properties("Discussion_MeetingType_Dimension_ID").Value = Properties("Discussion_MeetingType_Dimension_ID").Value
			item.Properties("Discussion_Meeting_Activity_ID").Value = Properties("Discussion_Meeting_Activity_ID").Value
			item.Properties("Discussion_Security_Dimension_ID").Value = Properties("Discussion_Security_Dimension_ID").Value
			item.Properties("Discussion_Status_Dimension_ID").Value = Properties("Discussion_Status_Dimension_ID").Value

			item.Show()

			' The reply subject is built from this subject with an RE prefix, and the host caption
			' then shows the resulting subject.
			Common.StringFunctions.AddPrefix(item.Properties("Discussion_Subject"), Properties("Discussion_Subject").Value, "RE")
			item.Host.CaptionKey = item.Properties("Discussion_Subject").Value
		End Sub

		<CallableAction(CallableActionMode.None)> Public Overridable Sub MarkComplete()
			' Sets the status to one fixed dimension GUID and flags the item as read.
			Properties("Discussion_Status_Dimension_ID").Value = "a616f2d0-b90a-406b-9645-09b65e7a6135"
			ItemRead = True
		End Sub

		''' <summary>
		''' After the base save, a root with an ID rewrites its context fields on every row whose
		''' root is this ID, all within the caller's DBScript.
		''' </summary>
		Protected Overrides Sub OnSaveInternal(ByVal dbs As OblaTec.BW2Browser.Database.DBScript, ByVal propertyResolver As System.Collections.Hashtable)
			MyBase.OnSaveInternal(dbs, propertyResolver)
			If CLng(Properties("Discussion_Root_Discussion_ID").Value) = 0 AndAlso ID <> 0 Then
				' Matching on root ID reaches replies at any depth because Reply copies the root
				' into every level; each value is rendered into the statement text by GetValueSQL.
				Dim groupUpdateStatement As String = "UPDATE terpDiscussions SET Discussion_Account_ID = " + Properties("Discussion_Account_ID").GetValueSQL(True, DateFormat.GeneralDate) +
					", Discussion_AccountContact_ID = " + Properties("Discussion_AccountContact_ID").GetValueSQL(True, DateFormat.GeneralDate) +
					", Discussion_Project_ID = " + Properties("Discussion_Project_ID").GetValueSQL(True, DateFormat.GeneralDate) +
					", Discussion_ProjectTask_ID = " + Properties("Discussion_ProjectTask_ID").GetValueSQL(True, DateFormat.GeneralDate) +
					", Discussion_Product_ID = " + Properties("Discussion_Product_ID").GetValueSQL(True, DateFormat.GeneralDate) +
					", Discussion_ProductVariant_ID = " + Properties("Discussion_ProductVariant_ID").GetValueSQL(True, DateFormat.GeneralDate) +
					", Discussion_Personnel_ID = " + Properties("Discussion_Personnel_ID").GetValueSQL(True, DateFormat.GeneralDate) +
					", Discussion_Team_ID = " + Properties("Discussion_Team_ID").GetValueSQL(True, DateFormat.GeneralDate) +
					", Discussion_PersonnelContact_ID = " + Properties("Discussion_PersonnelContact_ID").GetValueSQL(True, DateFormat.GeneralDate) +
					", Discussion_MeetingType_Dimension_ID = " + Properties("Discussion_MeetingType_Dimension_ID").GetValueSQL(True, DateFormat.GeneralDate) +
					", Discussion_Meeting_Activity_ID = " + Properties("Discussion_Meeting_Activity_ID").GetValueSQL(True, DateFormat.GeneralDate) +
					", Discussion_Security_Dimension_ID = " + Properties("Discussion_Security_Dimension_ID").GetValueSQL(True, DateFormat.GeneralDate) +
					", Discussion_Status_Dimension_ID = " + Properties("Discussion_Status_Dimension_ID").GetValueSQL(True, DateFormat.GeneralDate) +
					" WHERE Discussion_Root_Discussion_ID = " & ID
				dbs.AddSQL(groupUpdateStatement)

				' The named result set subdiscussions feeds the ForEach placeholders in the next
				' two calls, so it has to be added before them.
				dbs.AddSelect("subdiscussions", "SELECT Discussion_ID, Discussion_BOID FROM terpDiscussions WHERE Discussion_Root_Discussion_ID = " & ID)
				dbs.AddWriteMutationsForEach("[{ForEach.ResultSet.subdiscussions.Discussion_ID}]", BusinessObject.ID)

				' Posts one update event per reply row, passing that row's Discussion_BOID as the
				' business object along with the current user's ID.
				Portal.PostServerEvent(dbs, ServerEventEnum.UpdateEvent, "[{ForEach.ResultSet.subdiscussions.Discussion_ID}]", "[{ForEachOther.Discussion_BOID}]", Portal.User.ID, Long.MaxValue, "", "")

			End If
		End Sub

		Protected Overrides Sub OnLayout()
			MyBase.OnLayout()
			' On editable items, errors from this check, for example a failed CLng conversion, are
			' ignored so layout can continue.
			Try
				If [ReadOnly] = False Then
					' A root (root ID 0) must not carry a parent, so a non-zero parent link is
					' cleared.
					If CLng(Properties("Discussion_Root_Discussion_ID").Value) = 0 AndAlso CLng(Properties("Discussion_Parent_Discussion_ID").Value) <> 0 Then
						Properties("Discussion_Parent_Discussion_ID").Value = Nothing
					End If
				End If
			Catch
			End Try

			' Replies show the thread's context fields read-only, since saving the root overwrites
			' them for the whole thread anyway.
			If CLng(Properties("Discussion_Parent_Discussion_ID").Value) <> 0 Then
				Properties("Discussion_Account_ID").ReadOnly = True
				Properties("Discussion_AccountContact_ID").ReadOnly = True
				Properties("Discussion_Project_ID").ReadOnly = True
				Properties("Discussion_ProjectTask_ID").ReadOnly = True
				Properties("Discussion_Product_ID").ReadOnly = True
				' The product variant is locked through the runtime property
				' RuntimePV_Discussion_ProductVariant_ID, not the stored
				' Discussion_ProductVariant_ID.
				Properties("RuntimePV_Discussion_ProductVariant_ID").ReadOnly = True
				Properties("Discussion_Personnel_ID").ReadOnly = True
				Properties("Discussion_Team_ID").ReadOnly = True
				Properties("Discussion_PersonnelContact_ID").ReadOnly = True
				Properties("Discussion_MeetingType_Dimension_ID").ReadOnly = True
				Properties("Discussion_Meeting_Activity_ID").ReadOnly = True
				Properties("Discussion_Security_Dimension_ID").ReadOnly = True
				Properties("Discussion_Status_Dimension_ID").ReadOnly = True
			End If

		End Sub

	End Class
End Namespace
