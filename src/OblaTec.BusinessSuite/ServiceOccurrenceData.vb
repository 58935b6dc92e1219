''' <summary>
''' Plain data holder pairing a service target, service and assignment with a date and index.
''' </summary>
Public Class ServiceOccurrenceData

#Region "CONSTRUCTOR"

    Public Property ServiceTargetId As Long
    Public Property ServiceId As Long
    Public Property ServiceAssignmentId As Long
    Public Property [Date] As Date
    Public Property Index As Integer

#End Region

End Class
