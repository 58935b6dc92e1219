' BusinessItem subclass that adds no members; all behaviour is inherited.
Namespace Activities
Public Class AppointmentExternalParticipant
Inherits OblaTec.BW2Browser.BusinessObjects.BusinessItem
End Class
End Namespace
