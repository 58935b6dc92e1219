' System notification that shows an information bar for its linked item and points the item lookup
' at the business object chosen in Notification_Item_BusinessObject_ID.
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser
Imports OblaTec.BW2Browser.Database
Imports OblaTec.BW2Browser.Infos

Namespace Notifications
	Public Class SystemNotification
		Inherits BusinessSuiteBase

		Protected Overrides Sub OnLayout()
			' A failure while building the bar is logged and does not stop the base layout.
			Try
				DisplayInformationBar(CLng(Properties("Notification_Item_ID").Value), 0, "", "")
			Catch ex As Exception
				Portal.Trace.Log(ex, Me)
			End Try
			MyBase.OnLayout()
		End Sub

		Protected Overrides Sub OnPropertyChanged(ByVal sender As BusinessProperty, ByVal OldValue As Object)
			MyBase.OnPropertyChanged(sender, OldValue)
			If sender.Name = "Notification_Item_BusinessObject_ID" Then
				' An object ID of 0 clears the lookup target; any other ID is resolved to its GUID
				' through the portal.
				If CLng(sender.Value) = 0 Then
					Properties("Notification_Item_ID").BrowseGUID = Nothing
				Else
					Properties("Notification_Item_ID").BrowseGUID = Portal.GetItemGUIDbyID(CLng(sender.Value))
				End If
			End If
		End Sub

		<CallableAction(CallableActionMode.None)> Public Sub MarkComplete()
			Properties("Notification_Completed").Value = True
			ItemRead = True
		End Sub
	End Class
End Namespace
