' Phone call template that generates telephone call objects. A new template starts today with a
' base date of current date. Before save, it requires an assigned person or team and throws for
' the person field when neither is set.
Imports OblaTec.BW2Browser.BusinessObjects

Namespace Activities
	Public Class PhoneCallTemplate
		Inherits ActivityTemplate 
		
		Protected Overrides ReadOnly Property GeneratedBusinessObjectGuid() As String
			Get
				Return Nortavex.Business.Constants.Activities.Objects.TelephoneCall.Guid
			End Get
		End Property

		Protected Overrides Sub OnCreate()
			MyBase.OnCreate()
			
			' Only a new, unsaved template (ID 0) gets the default time.
			If ID = 0 Then
				Properties("ActivityTemplate_DateStart_Time").Value = Date.Today
			End If
		End Sub

		Protected Overrides Sub OnBeforeSave(ByRef cancel As Boolean)
			MyBase.OnBeforeSave(cancel)

			If Not cancel Then
				If Not (IsAssignedToPersonnel OrElse IsAssignedToTeam) Then
					cancel = True
					Throw New BW2DataMissingException(Properties("ActivityTemplate_AssignedTo_Personnel_ID"), Nothing, Nothing)
				End If
			End If
		End Sub

		Protected Overrides Sub SetDefaultValues()
			Properties("ActivityTemplate_DateStart_Base").Value = "[{CurrentDate}]"
		End Sub
	End Class
End Namespace
