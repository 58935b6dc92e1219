' Decides whether a date property of a recurrence needs time zone conversion, either from a set of
' business properties or from one table row. In both overloads, an all-day recurrence is never
' converted. For the three named date properties, when a start time column exists, the date is
' joined with that time and converted, and conversion is required only if the calendar date
' shifts. Every other case reports conversion as required.
Imports OblaTec.BusinessSuite.Recurrences
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.TimeZoneConversion

Namespace Recurrences
''' <summary>
''' Only validates date properties, and returns true if the date portion changes after the time zone conversion.
''' </summary>
Public Class ReccurenceDatesContextValidator
    Inherits ConversionContextValidatorBase

    Public Sub New(ByVal propertyName As String, ByVal serverTimeZone As TimeZoneInfo, ByVal clientTimeZone As TimeZoneInfo)
        MyBase.New(propertyName, serverTimeZone, clientTimeZone)
    End Sub

    Public Overrides Function IsRequired(ByVal properties As BusinessProperties, ByVal valueKind As ContextValidatorValueKind) As Boolean

        If properties.Exists("Recurrence_IsAllDay") AndAlso properties("Recurrence_IsAllDay").ValueAsBoolean Then
            Return False
        End If
        If "Recurrence_DateStart".Equals(propertyName) OrElse "Recurrence_DateEnd".Equals(propertyName) OrElse "BlockDate_Date".Equals(propertyName) Then
            If properties.Exists("Recurrence_TimeStart") Then
                ' Original or current values are chosen together for both the time and the date,
                ' so they always come from the same state.
                Dim time As Date = If(valueKind = ContextValidatorValueKind.Original, CDate(properties("Recurrence_TimeStart").OriginalValue), CDate(properties("Recurrence_TimeStart").Value))
                Dim dateStart As Date = If(valueKind = ContextValidatorValueKind.Original, CDate(properties(propertyName).OriginalValue), CDate(properties(propertyName).Value))
                ' Dropping any time part here means only the time of day from Recurrence_TimeStart
                ' affects the conversion.
                dateStart = dateStart.Date
                ' For example, a 00:30 start where the client zone is one hour ahead of the server
                ' converts to 23:30 on the previous day, so the dates differ and the result is
                ' True.
                Dim convertedDateStart As Date = TimeZoneInfo.ConvertTime(dateStart.Add(time.TimeOfDay), clientTimeZone, serverTimeZone).Date
                Return dateStart <> convertedDateStart
            End If
        End If
        Return True
    End Function

    Public Overrides Function IsRequired(ByVal t As TableAccessor, ByVal index As Integer) As Boolean
        If t.Exists("Recurrence_IsAllDay") AndAlso CBool(t.GetValue(index, "Recurrence_IsAllDay")) Then
            Return False
        End If
        If "Recurrence_DateStart".Equals(propertyName) OrElse "Recurrence_DateEnd".Equals(propertyName) OrElse "BlockDate_Date".Equals(propertyName) Then
            If t.Exists("Recurrence_TimeStart") Then
                Dim time As Date = CDate(t.GetValue(index, "Recurrence_TimeStart"))
                Dim dateStart As Date = CDate(t.GetValue(index, propertyName)).Date
                ' Table rows are converted from the server zone to the client zone, the reverse of
                ' the direction used in the BusinessProperties overload.
                Return TimeZoneInfo.ConvertTime(dateStart.Add(time.TimeOfDay), serverTimeZone, clientTimeZone).Date <> dateStart
            End If
        End If
        Return True
    End Function
End Class


End Namespace
