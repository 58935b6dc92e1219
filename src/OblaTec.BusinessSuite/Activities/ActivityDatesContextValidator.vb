' Tells a time-zone conversion validator, built from a property name and a server and client time
' zone, when its check applies. For appointments, appointment resources and absences that are
' marked all-day it returns False; in every other case it returns True. Two overloads apply the
' same rule, one to a set of business properties and one to a row of a table.
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.TimeZoneConversion

Namespace Activities

    Public Class ActivityDatesContextValidator
        Inherits ConversionContextValidatorBase

        ''' <summary>
        ''' Object ids whose all-day flag can turn the check off; any other object id always leaves
        ''' it required.
        ''' </summary>
        Private Shared ReadOnly AllDayActivityBoids As New HashSet(Of Long)(New Long() {Nortavex.Business.Constants.Activities.Objects.Appointment.Id, Nortavex.Business.Constants.Activities.Objects.AppointmentResource.Id, Nortavex.Business.Constants.Organization.Objects.Absence.Id})

        Public Sub New(propertyName As String, serverTimeZone As TimeZoneInfo, clientTimeZone As TimeZoneInfo)
            MyBase.New(propertyName, serverTimeZone, clientTimeZone)
        End Sub

        ''' <summary>
        ''' Both columns must exist, or the result is True and the check stays on. Example: an
        ''' absence with Activity_IsAllDay set gives False.
        ''' </summary>
        Public Overrides Function IsRequired(properties As BusinessProperties, valueKind As ContextValidatorValueKind) As Boolean
            If properties.Exists("Activity_IsAllDay") AndAlso properties.Exists("Activity_BOID") Then
                Dim boid As Long = CLng(properties("Activity_BOID").Value)
                If AllDayActivityBoids.Contains(boid) Then
                    Return Not properties("Activity_IsAllDay").ValueAsBoolean
                End If
            End If
            Return True
        End Function

        ''' <summary>
        ''' Same rule as the property overload, read from row index of the table, so lists and
        ''' single items give the same answer.
        ''' </summary>
        Public Overrides Function IsRequired(t As TableAccessor, index As Integer) As Boolean
            If t.Exists("Activity_IsAllDay") AndAlso t.Exists("Activity_BOID") Then
                Dim boid As Long = CLng(t.GetValue(index, "Activity_BOID"))
                If AllDayActivityBoids.Contains(boid) Then
                    Return Not CBool(t.GetValue(index, "Activity_IsAllDay"))
                End If
            End If
            Return True
        End Function

    End Class

End Namespace
