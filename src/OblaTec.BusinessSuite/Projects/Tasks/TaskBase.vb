' Provides the shared behaviour of project tasks: project membership rights, personnel
' restrictions and read-only copies of the parent project's settings. When a task is opened,
' OnOpenItemInternal queues three queries keyed by the item ID. OnAfterOpen reads results under
' the same keys to reject non-members, record manager rights and add the project fields. When a
' task is created, the same flags are defaulted or taken from a parent project, and changing the
' task's project reloads the copied fields.
Imports OblaTec.BW2Browser
Imports OblaTec.BusinessSuite.Projects.Tasks
Imports OblaTec.BW2Global
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.BusinessObjects.CallableAction
Imports OblaTec.BW2Browser.Forms
Imports OblaTec.BW2Browser.Infos
Imports OblaTec.BW2Browser.Database
Imports OblaTec.BW2Browser.Tools

Namespace Projects.Tasks

Public Class TaskBase
	Inherits BusinessSuiteBase

	Private m_SuppressDisposition As Boolean

	Private Const m_SQLParentProject As String = "SELECT Project_Currency_ID, Project_CurrencyRate, Project_Status_Dimension_ID, Project_BudgetPerTask, Project_TimeBudgetMonitoring FROM terpProjects "

	Property SuppressDisposition As Boolean
		Get
			Return m_SuppressDisposition
		End Get
		Set(value As Boolean)
			m_SuppressDisposition = value
		End Set
	End Property

	Public ReadOnly Property IsCurrentUserProjectManager As Boolean
		Get
			Return Properties("ProjectManagement_IsManager").ValueAsBoolean
		End Get
	End Property

	''' <summary>
	''' Adds the runtime flags before base creation. A new task starts with both flags set, and the
	''' flags are then overwritten from the parent when the parent carries them.
	''' </summary>
	Protected Overrides Sub OnCreate()
		Properties.Add("ProjectManagement_IsMember", BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tString, True, PropertyInfo.ContentType.ctNormal, 0)
		Properties.Add("ProjectManagement_IsManager", BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tString, True, PropertyInfo.ContentType.ctNormal, 0)

		If ID = 0 Then
			Properties("ProjectManagement_IsMember").ManagedValue = True
			Properties("ProjectManagement_IsManager").ManagedValue = True
		End If

		MyBase.OnCreate()

		' When the parent project does not admit everyone, assignable personnel are limited to the
		' project's personnel. A team entry is expanded to its members through COALESCE, and an
		' entry that is neither a team nor has members stays as the person.
		If Not Parent Is Nothing AndAlso _
		   Parent.Properties.Exists("Project_EveryoneIsMember") AndAlso CBool(Parent.Properties("Project_EveryoneIsMember").Value) = False Then
			Properties("ProjectTask_Personnel_ID").UserValidationRuleSQL = "Personnel_ID IN (SELECT COALESCE(TeamMember_Personnel_ID,Team_Personnel_ID,ProjectPersonnel_Personnel_ID) AS ProjectPersonnel_Personnnel_ID" &
												" FROM terpProjectsPersonnels" &
												" LEFT JOIN terpTeams ON Team_ID=ProjectPersonnel_Personnel_ID" &
												" LEFT JOIN terpTeamsMembers ON TeamMember_Team_ID=Team_ID" &
												" WHERE ProjectPersonnel_Project_ID = " & CLng(Properties("ProjectTask_Project_ID").Value) & " )"
		End If

		If Not Parent Is Nothing AndAlso Parent.Properties.Exists("ProjectManagement_IsManager") Then
			Properties("ProjectManagement_IsMember").ManagedValue = Parent.Properties("ProjectManagement_IsMember").Value
			Properties("ProjectManagement_IsManager").ManagedValue = Parent.Properties("ProjectManagement_IsManager").Value
		End If
	End Sub

	''' <summary>
	''' Result names are prefixed with the item ID so OnAfterOpen can find them; both membership
	''' queries resolve the project through the task's own ProjectTask_Project_ID.
	''' </summary>
	Public Shared Shadows Sub OnOpenItemInternal(ItemID As Long, boi As BusinessObjectInfo, dbs As DBScript)
		dbs.AddSelect(ItemID & "_Project_Props", "SELECT Project_Currency_ID, Project_CurrencyRate, Project_Status_Dimension_ID, Project_BudgetPerTask, Project_TimeBudgetMonitoring FROM terpProjects " & _
			" WHERE Project_ID=(SELECT ProjectTask_Project_ID FROM terpProjectsTasks WHERE ProjectTask_ID=" & ItemID & ")")

		Dim d As IDictionary = New Dictionary(Of String, Object)(StringComparer.InvariantCultureIgnoreCase)
		d("Item_ID") = ItemID
		d("Project_ID") = ItemID
		dbs.AddSelect(ItemID & "_IsMember", boi.Portal.Application.StartItem.ReplaceSQL("SELECT Project_ID" &
				" FROM terpProjects WHERE Project_ID=(SELECT ProjectTask_Project_ID FROM terpProjectsTasks WHERE ProjectTask_ID=[{Item_ID}]) AND ([{SQLTemplate.Projects.WhereMember}])", True, d, True))

		dbs.AddSelect(ItemID & "_IsManager", boi.Portal.Application.StartItem.ReplaceSQL("SELECT Project_ID" &
				" FROM terpProjects WHERE Project_ID=(SELECT ProjectTask_Project_ID FROM terpProjectsTasks WHERE ProjectTask_ID=[{Item_ID}]) AND ([{SQLTemplate.Projects.WhereManager}])", True, d, True))

		ReflectionInfo.InvokeBaseClass()
	End Sub

	Protected Overrides Sub OnAfterOpen(rs As ResultSet)
		MyBase.OnAfterOpen(rs)

		Dim IsMember As Boolean = rs.GetRowCount(ID & "_IsMember") > 0
		Dim IsManager As Boolean = rs.GetRowCount(ID & "_IsManager") > 0

		' A user who is not a project member gets no access: the item is closed before the
		' security exception is raised.
		If Not IsMember Then
			Close()
			Throw New BW2SecurityException("No read permission")
		Else
			Properties("ProjectManagement_IsMember").ManagedValue = IsMember
			Properties("ProjectManagement_IsManager").ManagedValue = IsManager

			Try
				CreateParentProjectProperties(rs.GetTable(ID & "_Project_Props"))
			Catch ex As Exception

			End Try

		End If

		' Runs on every path that does not throw, after the rights flags are set.
		SetReadOnly()
	End Sub

	Protected Overrides Sub OnPropertyChanged(sender As BusinessProperty, OldValue As Object)
		MyBase.OnPropertyChanged(sender, OldValue)

		Select Case sender.Name

			Case "ProjectTask_Project_ID"
				If Not sender.IsEmpty Then
					' A task whose project differs from the parent project's ID is shown
					' read-only.
					If Not Parent Is Nothing AndAlso Parent.Properties.Exists("Project_ID") AndAlso CLng(Parent.Properties("Project_ID").Value) <> CLng(Properties("ProjectTask_Project_ID").Value) Then
						Me.ReadOnly = True
					End If
				End If

				CreateParentProjectProperties(GetTable("SELECT Project_Currency_ID, Project_CurrencyRate, Project_Status_Dimension_ID, Project_BudgetPerTask, Project_TimeBudgetMonitoring FROM terpProjects  WHERE Project_ID=" & CLng(Properties("ProjectTask_Project_ID").Value)))

			Case "ProjectTask_Quality_Dimension_ID"
				Dim Quality_Dimension_ID As Long = CLng(sender.Value)
				' Decimal Nothing is 0, so an empty quality dimension sets ProjectTask_Quality to
				' 0.
				Dim Quality As Decimal = Nothing

				If Not sender.IsEmpty Then
					Quality = Portal.Cache.GetItemDecimal(Quality_Dimension_ID, "[{Dimension_CustomMoney01}]")
				End If

				Properties("ProjectTask_Quality").ManagedValue = Quality
		End Select
	End Sub

	''' <summary>
	''' Copies the first row of the given project query into properties of the same names, adding
	''' any that are missing with a type taken from the column type. Each copied property is made
	''' read-only. A Nothing or empty table leaves the properties unchanged.
	''' </summary>
	Protected Sub CreateParentProjectProperties(t As Table)
		If Not t Is Nothing AndAlso t.RowCount > 0 Then
			For i As Integer = 0 To t.Columns.Count - 1
				Dim Field As String = t.Columns.Column(i).Name

				If Not Properties.Exists(Field) Then
					Properties.Add(Field, BusinessProperties.GetPropertyDatatype(t.Columns.Column(i).DataType), True, PropertyInfo.ContentType.ctNormal, 0)
				End If

				Properties(Field).ManagedValue = t.GetValue(0, i)
				Properties(Field).ReadOnly = True
			Next
		End If
	End Sub

	Public Shared Function GetProjectTask_Project_ID(portal As Portal, ProjectTask_ID As Long) As Long
		Dim Project_ID As Long

		' The cache is used only when it holds the task and its business object has a Project_ID
		' field; otherwise the value comes straight from terpProjectsTasks.
		If portal.Cache.CacheExists(ProjectTask_ID) AndAlso portal.Cache.GetCacheFieldIndex(portal.Cache.GetItemBOID(ProjectTask_ID), "Project_ID") >= 0 Then
			Project_ID = portal.Cache.GetItemID(ProjectTask_ID, "[{Project_ID}]")
		Else
			Project_ID = portal.GetSQLValue("SELECT ProjectTask_Project_ID FROM terpProjectsTasks WHERE ProjectTask_ID=" & ProjectTask_ID)
		End If

		Return Project_ID
	End Function

End Class

End Namespace
