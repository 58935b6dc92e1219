' Supplies the database item IDs of the job notification icons that are passed to UpdateJob. GUID
' holds the fixed GUID strings. ID_Class resolves each of them through the portal into a Long
' field of the same name. The ID property builds that object once, on first access, and then
' reuses it.
Imports System.Reflection

Namespace JobEngine
Public Class JobNotificationIcon
    ''' <summary>
    ''' Built on first access and kept for the process. The check is not locked, so concurrent first
    ''' reads may each build one.
    ''' </summary>
    Private Shared m_ID As ID_Class


    Public Shared ReadOnly Property ID() As ID_Class
        <DebuggerStepThrough()> _
        Get
            ' Resolves through whichever Portal.CurrentInstance is active at that first access.
            If m_ID Is Nothing Then m_ID = New ID_Class(Portal.CurrentInstance, GetType(GUID))
            Return m_ID
        End Get
    End Property

    Public Class GUID
        Public Const OK As String = "caeb587d-5034-4fe6-b83c-095e0cf42aa6"
        Public Const Warning As String = "8ca3f294-28d9-4c9a-9d21-ee4c88d42f61"
        Public Const [Error] As String = "654828b7-f326-4a8e-a5b3-e84e66d053e4"
        Public Const SystemFailure As String = "5ae66330-5fca-4a48-b085-d56b21b4d5c3"
    End Class

    Public Class ID_Class
        Public ReadOnly OK As Long
        Public ReadOnly Warning As Long
        Public ReadOnly [Error] As Long
        Public ReadOnly SystemFailure As Long

        ''' <summary>
        ''' For each public String field of t, writes p.GetItemIDbyGUID(value) into this object's
        ''' field of the same name, even though that field is ReadOnly. Names must match exactly: a
        ''' constant with no matching field is skipped, and a field with no constant stays 0.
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
