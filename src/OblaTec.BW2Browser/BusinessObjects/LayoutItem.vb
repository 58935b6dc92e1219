' Keeps each X_BusinessSolution_Guid property in step with its X_BusinessObject_ID property. For
' example, when Header_BusinessObject_ID changes, Header_BusinessSolution_Guid (if it exists)
' receives the solution GUID of the object group with that ID, or else of the business object with
' that ID. An empty value or an unknown ID leaves it unchanged.
Imports OblaTec.BW2Browser.Infos

Namespace BusinessObjects
	Public Class LayoutItem
		Inherits OverridableBusinessItem

		Protected Overrides Sub OnPropertyChanged(ByVal sender As BusinessProperty, ByVal OldValue As Object)
			MyBase.OnPropertyChanged(sender, OldValue)
			If sender.Name.EndsWith("_BusinessObject_ID", StringComparison.InvariantCultureIgnoreCase) Then
				Dim propNameSolutionGuid As String = Replace(sender.Name, "_BusinessObject_ID", "_BusinessSolution_Guid", 1, -1, CompareMethod.Text)
				If Properties.Exists(propNameSolutionGuid) Then
					If Not sender.IsEmpty Then
						' Groups are checked first, so an ID known as both a group and an object
						' takes the group's solution.
						If Portal.ConfigurationInfo.BusinessObjectGroupInfos.Exists(CLng(sender.Value)) Then
							Properties.Item(propNameSolutionGuid).ManagedValue = Portal.ConfigurationInfo.BusinessObjectGroupInfos.Item(CLng(sender.Value)).BusinessSolutionGUID
						ElseIf Portal.ConfigurationInfo.BusinessObjectInfos.Exists(CLng(sender.Value)) Then
							Properties.Item(propNameSolutionGuid).ManagedValue = Portal.ConfigurationInfo.BusinessObjectInfos.Item(CLng(sender.Value)).BusinessSolutionGUID
						End If
					End If
				End If
			End If
		End Sub

	End Class
End Namespace
