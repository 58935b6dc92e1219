' Exposes the system clock and the machine's local time zone through ITimeService, so callers get
' current times and local conversions from the interface.
Imports Nortavex

Namespace Tools
Public Class TimeService
    Implements ITimeService

    Public ReadOnly Property Now() As DateTime Implements ITimeService.Now
        Get
            Return DateTime.Now
        End Get
    End Property

    Public ReadOnly Property Today() As DateTime Implements ITimeService.Today
        Get
            Return DateTime.Today
        End Get
    End Property

    Public ReadOnly Property LocalTimeZone() As TimeZoneInfo Implements ITimeService.LocalTimeZone
        Get
            Return TimeZoneInfo.Local
        End Get
    End Property

    ''' <summary>
    ''' ConvertTime keeps the instant and changes only the offset to the local zone's.
    ''' </summary>
    Public Function ToLocalTime(ByVal dateTimeOffset As DateTimeOffset) As DateTimeOffset Implements ITimeService.ToLocalTime
        Return TimeZoneInfo.ConvertTime(dateTimeOffset, LocalTimeZone)
    End Function

    ''' <summary>
    ''' The input's Kind is replaced by Local, so a UTC value is read as local clock time. If
    ''' LocalTimeZone's offset differed from the system zone's, the clock time would be shifted by
    ''' that difference and re-expressed in LocalTimeZone's offset.
    ''' </summary>
    Public Function ToDateTimeOffset(ByVal dateTime As DateTime) As DateTimeOffset Implements ITimeService.ToDateTimeOffset
        Dim localDateTime As DateTime = DateTime.SpecifyKind(dateTime, DateTimeKind.Local)
        Dim offsetDifference As TimeSpan = TimeZoneInfo.Local.GetUtcOffset(localDateTime) - LocalTimeZone.GetUtcOffset(localDateTime)
        If offsetDifference <> TimeSpan.Zero Then
            Return New DateTimeOffset(localDateTime.Add(offsetDifference)).ToOffset(LocalTimeZone.GetUtcOffset(localDateTime))
        End If
        Return New DateTimeOffset(localDateTime)
    End Function

End Class
End Namespace 'OblaTec.BW2Browser.Tools
