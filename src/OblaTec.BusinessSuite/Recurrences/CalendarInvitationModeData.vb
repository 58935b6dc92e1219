' Holds an appointment id and a start date, both fixed at construction, plus two lists of ids that
' start empty and are filled by callers. Callers fill them through the properties that return
' those lists. HasParticipants only reports whether the participant list has any entries.
Namespace Recurrences
Public Class CalendarInvitationModeData
    Private m_MasterAppointmentId As Long
    Private m_Date As DateTime
    Private m_SlaveAppointmentIds As List(Of Long)
    Private m_ParticipatingUserIds As List(Of Long)

    Public Sub New(ByVal appointmentId As Long, ByVal appointmentDate As DateTime)
        m_MasterAppointmentId = appointmentId
        m_Date = appointmentDate
        m_SlaveAppointmentIds = New List(Of Long)
        m_ParticipatingUserIds = New List(Of Long)
    End Sub

    ''' <summary>
    ''' The property returns the object's own list instance rather than a copy, so anything a caller
    ''' adds or removes changes this object's state directly.
    ''' </summary>
    Public ReadOnly Property SlaveAppointmentIDs As List(Of Long)
        Get
            Return m_SlaveAppointmentIds
        End Get
    End Property

    Public ReadOnly Property ParticipatingUserIDs As List(Of Long)
        Get
            Return m_ParticipatingUserIds
        End Get
    End Property

    Public ReadOnly Property HasParticipants As Boolean
        Get
            Return m_ParticipatingUserIds.Count > 0
        End Get
    End Property

    Public ReadOnly Property StartDate As Date
        Get
            Return m_Date
        End Get
    End Property

    Public ReadOnly Property AppointmentId As Long
        Get
            Return m_MasterAppointmentId
        End Get
    End Property
End Class


End Namespace
