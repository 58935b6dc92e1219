' Supplies the database item IDs of the job status values, such as Scheduled, which JobEngine
' gives new entries, and Pending, which it gives their commands. GUID holds the fixed GUID
' strings. ID_Class resolves them through the portal into Long fields with matching names. The ID
' property builds that object lazily, once per process, from whichever Portal.CurrentInstance is
' active at first access.
Imports System.Reflection

Namespace JobEngine
Public Class JobStatus
	''' <summary>
	''' Unlocked lazy cache: simultaneous first reads may build more than one instance, and the last
	''' assignment is kept.
	''' </summary>
	Private Shared m_ID As ID_Class


	Public Shared ReadOnly Property ID() As ID_Class
		<DebuggerStepThrough()> _
		Get
			If m_ID Is Nothing Then m_ID = New ID_Class(Portal.CurrentInstance, GetType(GUID))
			Return m_ID
		End Get
	End Property

	Public Class GUID
		Public Const Scheduled As String = "4cbd8304-5be2-41d5-8f7f-cea0a097734f"
		Public Const Running As String = "dee2b041-ed42-4f0a-861d-a3c7b20ebf81"
		Public Const Pending As String = "cd9234ea-3fdf-40be-9c2a-02b4e6c5c377"
		Public Const Failed As String = "e1752321-6bc5-4923-a094-d6315ca04cda"
		Public Const Completed As String = "c1bb1038-7453-4352-b0c7-5d94059446d8"
		Public Const Warning As String = "4f92b4b5-6b2d-487f-9123-d359678c9927"
		Public Const Cancelled As String = "6c2e9b95-fc4b-4be5-aaed-de6d1ce3f17d"
		Public Const Interrupted As String = "c527eafa-29f5-48bc-8fc5-2a0149dc758e"
		Public Const WaitForExternalEvent As String = "a43cc44b-8eb6-4762-9260-8ea057f11857"
	End Class

	Public Class ID_Class
		Public ReadOnly Scheduled As Long
		Public ReadOnly Running As Long
		Public ReadOnly Pending As Long
		Public ReadOnly Failed As Long
		Public ReadOnly Completed As Long
		Public ReadOnly Warning As Long
		Public ReadOnly Cancelled As Long
		Public ReadOnly Interrupted As Long
		Public ReadOnly WaitForExternalEvent As Long

		''' <summary>
		''' Pairs fields by name using reflection and writes each ReadOnly Long from
		''' p.GetItemIDbyGUID. A constant whose name has no matching field is skipped, and a field
		''' without a constant stays 0.
		''' </summary>
		Friend Sub New(ByVal p As Portal, ByVal t As Type)
			For Each fi As FieldInfo In t.GetFields()
				If fi.FieldType Is GetType(String) Then
					Dim myfi As FieldInfo = Me.GetType().GetField(fi.Name)
					If myfi Is Nothing = False Then
						myfi.SetValue(Me, p.GetItemIDbyGUID(CStr(fi.GetValue(Nothing))))
					End If
				End If
			Next
		End Sub
	End Class

End Class

End Namespace
