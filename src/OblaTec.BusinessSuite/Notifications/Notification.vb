' Notification item that links to another record and routes server events to its recipient and
' sender. Saved notifications lock their routing fields. New ones take their item link from a
' saved parent, and the default action opens the linked record.
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Global
Imports OblaTec.BW2Browser
Imports OblaTec.BW2Browser.Database
Imports OblaTec.BW2Browser.Infos

Namespace Notifications
	Public Class Notification
		Inherits BusinessSuiteBase

		Protected Overrides Sub OnCreate()

			MyBase.OnCreate()

			If ID <> 0 Then

				Properties("Notification_Item_ID").ReadOnly = True
				Properties("Notification_Item_BusinessObject_ID").ReadOnly = True
				Properties("Notification_Subject").ReadOnly = True
				Properties("Notification_Text").ReadOnly = True
				Properties("Notification_User_ID").ReadOnly = True
				Properties("Notification_Sender_User_ID").ReadOnly = True

			Else

				' The business object ID comes from the parent's Item_BOID, so the pair of values
				' identifies the linked record.
				If Parent IsNot Nothing AndAlso Parent.ID <> 0 Then

					Properties("Notification_Item_ID").Value = Parent.ID
					Properties("Notification_Item_BusinessObject_ID").Value = CLng(Parent.Properties("Item_BOID").Value)

				End If

			End If

		End Sub

		''' <summary>
		''' Events go to the recipient and, except for deletes, also to a different sender: sender 5
		''' with recipient 5 gets one event, sender 5 with recipient 9 gets two.
		''' </summary>
		Protected Overrides Sub OnPostServerEvent(ByVal se As PostServerEventStructure, ByRef cancel As Boolean)
			MyBase.OnPostServerEvent(se, cancel)
			Dim recipient_id = CLng(Properties("Notification_User_ID").Value)
			PostServerEvent(se.Dbs, se.EventType, se.Source_ID, recipient_id, se.Filter)
			If se.EventType <> ServerEventEnum.DeleteEvent Then
				Dim sender_id = CLng(Properties("Notification_Sender_User_ID").Value)
				If sender_id <> recipient_id Then PostServerEvent(se.Dbs, se.EventType, se.Source_ID, sender_id, se.Filter)
			End If
			cancel = True
		End Sub

		Public Overrides Sub InvokeDefaultAction()

			Dim itemID As Long = CLng(Properties("Notification_Item_ID").Value)
			Dim BOID As Long = CLng(Properties("Notification_Item_BusinessObject_ID").Value)

			' A notification without a linked item falls back to the base default action.
			If itemID = 0 Then
				MyBase.InvokeDefaultAction()
				Return
			End If

			Portal.IsItemRead(ID) = True

			Dim item As BusinessItem = OpenItem(itemID)
			item.InvokeDefaultAction()
			' A linked item that its own default action left hidden is closed again, so it is not
			' left open.
			If Not item.Visible Then
				item.Close()
			End If

		End Sub

		<CallableAction(CallableActionMode.None)> Public Sub MarkComplete()
			Properties("Notification_Completed").Value = True
			ItemRead = True
		End Sub

		<CallableAction(CallableActionMode.None)> Public Sub MarkMonitoringComplete()
			Properties("Notification_MonitoringCompleted").Value = True
			ItemRead = True
		End Sub

	End Class
End Namespace
