''' <summary>
''' Maps three status GUID constants to portal item IDs and caches the result in a shared field.
''' ID_Class reads each string field of GUID by reflection and fills its own field of the same name
''' with the ID that the portal returns for that GUID. Only the first read of ID queries the current
''' portal; later reads reuse that result.
''' </summary>
Public Class WorkCalendarExceptionStatus
	Public Class GUID
		Public Const Requested As String = "6ded52a4-b6bc-4f18-a767-c90173a8d10e"
		Public Const Approved As String = "90dcef6d-e23c-4a09-bd95-0278c38c5741"
		Public Const Refused As String = "7242a940-781d-4dd9-bdb3-004eaff9581c"
	End Class

	Public Class ID_Class
		Public ReadOnly Requested As Long
		Public ReadOnly Approved As Long
		Public ReadOnly Refused As Long

		Friend Sub New(p As BW2Browser.Portal, t As Type)
			For Each fi In t.GetFields()
				If fi.FieldType Is GetType(String) Then
					Dim myfi = Me.GetType().GetField(fi.Name)
					If myfi IsNot Nothing Then myfi.SetValue(Me, p.GetItemIDbyGUID(CStr(fi.GetValue(Nothing))))
				End If
			Next
		End Sub

	End Class

	Public Shared ReadOnly Property ID As ID_Class
		<DebuggerStepThrough()>
		Get
			If m_ID Is Nothing Then
				m_ID = New ID_Class(BW2Browser.Portal.CurrentInstance, GetType(GUID))
			End If
			Return m_ID
		End Get
	End Property
	Private Shared m_ID As ID_Class
End Class
