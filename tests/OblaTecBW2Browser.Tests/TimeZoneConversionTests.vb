Imports System.Reflection
Imports OblaTec.BW2Browser.TimeZoneConversion

Public Class TimeZoneConversionTests

    Private Shared ReadOnly ServerZone As TimeZoneInfo = TimeZoneInfo.CreateCustomTimeZone("Test+2", TimeSpan.FromHours(2), "Test+2", "Test+2")
    Private Shared ReadOnly ClientZone As TimeZoneInfo = TimeZoneInfo.CreateCustomTimeZone("Test+0", TimeSpan.Zero, "Test+0", "Test+0")

    ''' <summary>
    ''' A converter switched on as Initialize would after reading the portal settings: server
    ''' at UTC+2, client at UTC+0, "Task_Start" converted as time, "Task_Due" as date.
    ''' </summary>
    Private Shared Function NewConverter() As TimeZoneConverter
        Dim c As New TimeZoneConverter()
        Dim t As Type = GetType(TimeZoneConverter)
        Dim flags As BindingFlags = BindingFlags.NonPublic Or BindingFlags.Instance
        t.GetField("m_ConversionRequired", flags).SetValue(c, True)
        t.GetField("m_ServerTimeZone", flags).SetValue(c, ServerZone)
        t.GetField("m_LocalTimeZone", flags).SetValue(c, ClientZone)
        Dim names As New Dictionary(Of String, IConversionContextValidator) From {{"Task_Start", Nothing}, {"Task_Due", Nothing}}
        t.GetField("m_PropertyNames", flags).SetValue(c, names)
        t.GetField("m_DateConversionPropertyNames", flags).SetValue(c, New HashSet(Of String) From {"Task_Due"})
        Return c
    End Function

    <Fact>
    Public Sub WithoutInitialize_TimesPassUnchanged()
        Dim c As New TimeZoneConverter()
        Dim d As New DateTime(2024, 3, 1, 10, 0, 0)
        Assert.False(c.IsRequired)
        Assert.Equal(d, c.ToClientTime("Task_Start", d))
        Assert.Equal(d, c.ToServerTime("Task_Start", d))
        Assert.Equal(PropertyConversion.Never, c.IsRequiredForProperty("Task_Start"))
    End Sub

    <Fact>
    Public Sub ToClientTime_MovesByTheZoneDifference()
        Dim c As TimeZoneConverter = NewConverter()
        Assert.Equal(New DateTime(2024, 3, 1, 8, 0, 0), c.ToClientTime("Task_Start", New DateTime(2024, 3, 1, 10, 0, 0)))
    End Sub

    <Fact>
    Public Sub ToServerTime_IsTheInverse()
        Dim c As TimeZoneConverter = NewConverter()
        Assert.Equal(New DateTime(2024, 3, 1, 10, 0, 0), c.ToServerTime("Task_Start", New DateTime(2024, 3, 1, 8, 0, 0)))
    End Sub

    <Fact>
    Public Sub DateProperty_MovesAWholeDayAndStaysAtMidnight()
        Dim c As TimeZoneConverter = NewConverter()
        ' Server midnight of 1 March is 22:00 on 28 February on the client.
        Assert.Equal(New DateTime(2024, 2, 29), c.ToClientTime("Task_Due", New DateTime(2024, 3, 1)))
    End Sub

    ''' <summary>
    ''' A date goes to the server from the client's zone, not the machine's. Client UTC-14 and
    ''' server UTC-13 lie west of every machine zone: client midnight of 1 March is 01:00 at the
    ''' server, so 2 March is stored.
    ''' </summary>
    <Fact>
    Public Sub DateProperty_ToServerTime_StartsFromTheClientZone()
        Dim c As TimeZoneConverter = NewConverter()
        Dim flags As BindingFlags = BindingFlags.NonPublic Or BindingFlags.Instance
        GetType(TimeZoneConverter).GetField("m_ServerTimeZone", flags).SetValue(c, TimeZoneInfo.CreateCustomTimeZone("Test-13", TimeSpan.FromHours(-13), "Test-13", "Test-13"))
        GetType(TimeZoneConverter).GetField("m_LocalTimeZone", flags).SetValue(c, TimeZoneInfo.CreateCustomTimeZone("Test-14", TimeSpan.FromHours(-14), "Test-14", "Test-14"))
        Assert.Equal(New DateTime(2024, 3, 2), c.ToServerTime("Task_Due", New DateTime(2024, 3, 1)))
    End Sub

    <Fact>
    Public Sub IsRequiredForProperty_KnowsTheConvertedProperties()
        Dim c As TimeZoneConverter = NewConverter()
        Assert.Equal(PropertyConversion.Always, c.IsRequiredForProperty("Task_Start"))
        Assert.Equal(PropertyConversion.Never, c.IsRequiredForProperty("Task_Name"))
    End Sub

End Class
