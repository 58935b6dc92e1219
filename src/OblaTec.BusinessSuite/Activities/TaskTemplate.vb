' Task template that generates task objects. A new template gets today as both start and end time
' and a base date of current date. Before save, it requires a person or a team after the base
' checks have passed.
Imports OblaTec.BW2Browser.BusinessObjects

Namespace Activities	
	Public Class TaskTemplate
		Inherits ActivityTemplate 
		
		Protected Overrides Sub OnCreate()
			MyBase.OnCreate()
			
			If ID = 0 Then
				'Specify time, by default it will be midnight
				Properties("ActivityTemplate_DateStart_Time").Value = Date.Today
				Properties("ActivityTemplate_DateEnd_Time").Value = Date.Today
			End If
		End Sub

		Protected Overrides Sub OnBeforeSave(ByRef cancel As Boolean)
			MyBase.OnBeforeSave(cancel)

			' The check runs only when the base checks did not cancel.
			If Not cancel AndAlso Not IsAssignedToPersonnel AndAlso Not IsAssignedToTeam Then
				cancel = True
				Throw New BW2DataMissingException(Properties("ActivityTemplate_AssignedTo_Personnel_ID"), Nothing, Nothing)
			End If
		End Sub

		Protected Overrides Sub SetDefaultValues()
			Properties("ActivityTemplate_DateStart_Base").Value = "[{CurrentDate}]"
		End Sub

		Protected Overrides ReadOnly Property GeneratedBusinessObjectGuid() As String
			Get
				Return Nortavex.Business.Constants.Activities.Objects.Task.Guid
			End Get
		End Property
	End Class
End Namespace
