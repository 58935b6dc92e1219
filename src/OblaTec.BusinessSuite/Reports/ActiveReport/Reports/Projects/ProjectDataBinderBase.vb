Imports OblaTec.BW2Browser.Tools

Namespace Reports.ActiveReport.Reports.Projects
	''' <summary>
	''' Data binder base. It reads the project task tree from the item's treegrid and fetches the
	''' activities of the tasks that have no children.
	''' </summary>
	Public MustInherit Class ProjectDataBinderBase

		Inherits DataBinder

		Private m_HostHidden As Boolean = False

		Public Overrides Sub Dispose()

			'-- There was a problem with this item. The frm was created but hidden, never disposed.
			'-- It appeared in the host page as an opened child page.

			On Error Resume Next

			' The item is hidden only if GetProjectTasksTable had to show it. An item the user
			' already had open stays visible.
			If m_HostHidden AndAlso Not ReportEngine.BusinessItem.Host Is Nothing Then
				ReportEngine.BusinessItem.Hide()
			End If

		End Sub

		Protected Overridable Function GetProjectTasksTable() As Table

			Dim Item As BW2Browser.BusinessObjects.BusinessItem = ReportEngine.BusinessItem

			' The json serialization for the treegrid is done by the client's browser
			' therefore the item has to be loaded inside a responding browser, even if
			' the user isn't looking at the report
			m_HostHidden = Item.Host Is Nothing
			If m_HostHidden Then
				Item.Show(True)
			End If

			' The shown host must contain a treegrid named TGProjectsTasks.
			Dim TG As BW2Browser.Controls.TreeGrid = CType(Item.Host.Control("TGProjectsTasks"), BW2Browser.Controls.TreeGrid)

			' This give a table filled with the values currently visible in the treegrid
			' columns. No additional select is needed.
			TG.RefreshData()
			' This sets the level order from the parent task ID column. CalculateDetailTable walks
			' the rows in this order.
			TableUtilities.UpdateLevelOrder(TG.InnerTable, TG.IDColumn, "ProjectTask_Parent_ProjectTask_ID")

			Return TG.InnerTable

		End Function

		Protected Overridable Function GetProjectTasksLowestLevelActivitiesTable(ProjectTasksTable As Table) As Table

			Dim Result As Table = Nothing

			Dim S As String = ""
			For r As Integer = 0 To ProjectTasksTable.RowCount - 1
				' Only tasks without children get activities.
				If CBool(ProjectTasksTable.GetValue(r, "BW2HasChildren")) Then Continue For
				If S <> "" Then S &= ","
				S &= CLng(ProjectTasksTable.GetValue(r, "ProjectTask_ID"))
			Next

			' If there are no such tasks, no query runs and Nothing is returned. Callers must
			' handle Nothing.
			If S <> "" Then
				Dim SQL As String = "SELECT Activity_ProjectTask_ID, Activity_DateStart, Activity_Subject, Activity_AssignedTo_Personnel_ID, "
				SQL &= "Status = Activity_Status_Dimension_ID "
				SQL &= "FROM terpActivities "
				SQL &= "WHERE Activity_ProjectTask_ID IN (" & S & ") AND [{SQLTemplate.Activities.WhereHidePrivate}] "
				SQL &= "ORDER BY Activity_DateStart "

				' ReplaceSQL expands the placeholder that leaves out private activities.
				Result = ReportEngine.Portal.GetTable(ReportEngine.BusinessItem.ReplaceSQL(SQL, True, Nothing, False))
			End If

			Return Result

		End Function

	End Class
End Namespace
