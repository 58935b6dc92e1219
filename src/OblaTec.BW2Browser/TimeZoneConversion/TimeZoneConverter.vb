Imports OblaTec.BW2Browser.BusinessObjects

Namespace TimeZoneConversion
  ''' <summary>
  ''' Until Initialize switches conversion on, every conversion returns its input unchanged.
  ''' </summary>
  Public NotInheritable Class TimeZoneConverter

    Private m_LocalTimeZone As TimeZoneInfo
    Private m_ServerTimeZone As TimeZoneInfo
    Private m_ConversionRequired As Boolean
    Private m_PropertyNames As Dictionary(Of String, IConversionContextValidator)
    Private m_DateConversionPropertyNames As HashSet(Of String)

    Public ReadOnly Property IsRequired As Boolean
      Get
        Return m_ConversionRequired
      End Get
    End Property

    ''' <summary>
    ''' A Nothing validator means always convert, and a validator means the caller must ask it.
    ''' AndAlso keeps m_PropertyNames, which is built only when conversion is on, from being read
    ''' otherwise.
    ''' </summary>
    Public Function IsRequiredForProperty(propertyName As String) As PropertyConversion
      If m_ConversionRequired AndAlso m_PropertyNames.ContainsKey(propertyName) Then
        If m_PropertyNames(propertyName) Is Nothing Then
          Return PropertyConversion.Always
        Else
          Return PropertyConversion.ContextDependent
        End If
      Else
        Return PropertyConversion.Never
      End If
    End Function

    ''' <summary>
    ''' Call only for a ContextDependent property. An unknown name throws, and with conversion off
    ''' the dictionary is Nothing.
    ''' </summary>
    Public Function GetContextValidator(propertyName As String) As IConversionContextValidator
      Return m_PropertyNames(propertyName)
    End Function

    Public Function ToClientTime(propertyName As String, serverTime As DateTime) As DateTime
      If Not m_ConversionRequired Then
        Return serverTime
      Else
        ' Date-only properties move a whole day and stay at midnight, never keeping the input
        ' date. With server UTC+2 and client UTC+0, server midnight of 1 March is 22:00 on 28
        ' February on the client, so 28 February is returned.
        If m_DateConversionPropertyNames Is Nothing OrElse Not m_DateConversionPropertyNames.Contains(propertyName) Then
          ' A serverTime of Kind Local or Utc that disagrees with m_ServerTimeZone makes
          ' ConvertTime throw ArgumentException.
          Return TimeZoneInfo.ConvertTime(serverTime, m_ServerTimeZone, m_LocalTimeZone)
        Else
          'server local date = client date and nothing takes place, we don't question how to convert a date like it means time
          'as long as time zone offset is less then 24 hours, the next behavior allows date shohwn on client to start and finish
          'at the same moment by server local dates. Unless these dates are multidate and they look differently in team versions,
          'no other impact takes place
          If TimeZoneInfo.ConvertTime(serverTime.Date, m_ServerTimeZone, m_LocalTimeZone) < serverTime.Date Then
            Return serverTime.Date.AddDays(-1)
          Else
            Return serverTime.Date.AddDays(1)
          End If
        End If
      End If
    End Function

    Public Function ToServerTime(propertyName As String, clientTime As DateTime) As DateTime
      If Not m_ConversionRequired Then
        Return clientTime
      Else
        If m_DateConversionPropertyNames Is Nothing OrElse Not m_DateConversionPropertyNames.Contains(propertyName) Then
          ' Resetting the kind lets a Local value count as m_LocalTimeZone time instead of being
          ' rejected. A time skipped by a daylight saving change in that zone throws.
          Return TimeZoneInfo.ConvertTime(TimeZoneInfo.ConvertTimeToUtc(DateTime.SpecifyKind(clientTime, DateTimeKind.Unspecified), m_LocalTimeZone), m_ServerTimeZone)
        Else
          'client local date = server date and nothing takes place, we don't question how to convert a date like it means time
          'as long as time zone offset is less then 24 hours, the next behavior allows date shohwn on client to start and finish
          'at the same moment by server local dates. Unless these dates are multidate and they look differently in team versions,
          'no other impact takes place
          If TimeZoneInfo.ConvertTime(DateTime.SpecifyKind(clientTime.Date, DateTimeKind.Unspecified), m_LocalTimeZone, m_ServerTimeZone) < clientTime.Date Then
            ' Resetting the kind makes the date count as m_LocalTimeZone time, whatever its
            ' Kind was.
            Return clientTime.Date.AddDays(-1)
          Else
            Return clientTime.Date.AddDays(1)
          End If
        End If
      End If
    End Function

    Friend Sub Initialize(p As Portal)
      m_ConversionRequired = False
      m_LocalTimeZone = Nortavex.ContainerFactory.GetItem(Of Nortavex.ITimeService)(Nothing).LocalTimeZone

      ' DESC puts the user's own flag row before the global one, since SQL Server sorts NULL
      ' lowest.
      Dim tables = p.GetTablesNoCacheUpdate(
        "SELECT UserRegistryEntry_Value " &
        "FROM tbw2RegistryEntries JOIN tbw2Items ON RegistryEntry_ID = Item_ID " &
        "JOIN tbw2UserRegistryEntries ON UserRegistryEntry_RegistryEntry_ID = RegistryEntry_ID AND " &
        "(UserRegistryEntry_User_ID IS NULL OR UserRegistryEntry_User_ID = " & CStr(p.User.ID) & ") " &
        "WHERE Item_Guid = 'f4da0d4c-461d-46a6-97fd-d18de4318b1e' ORDER BY UserRegistryEntry_User_ID DESC",
        "SELECT UserRegistryEntry_Value " &
        "FROM tbw2RegistryEntries JOIN tbw2Items ON RegistryEntry_ID = Item_ID " &
        "JOIN tbw2UserRegistryEntries ON UserRegistryEntry_RegistryEntry_ID = RegistryEntry_ID AND UserRegistryEntry_User_ID IS NULL " &
        "WHERE Item_Guid = '0e0f66e0-fb62-48ba-9c33-130725aaaf68'",
        "SELECT Dimension_Code, Dimension_CustomVarchar01, Dimension_CustomBit01 FROM terpDimensions " &
        "JOIN tbw2Items ON Dimension_BOID = Item_ID WHERE Item_Guid = '7bcae821-bcc2-4b29-aadb-4d7ddc8b70dc' AND Dimension_Active = 1")

      If tables(0).RowCount > 0 AndAlso CBool(tables(0).GetValue(0, 0)) Then
        'the check of registry value is actually of little sense since both user-specific and global reg entries
        'are now set by calculaion process... until configuration for the entry is used rather than global version of e03web.dll.
        'however let it be
        Dim serverTimezoneId As String = If(tables(1).RowCount > 0, CStr(tables(1).GetValue(0, 0)), Nothing)
        If Not String.IsNullOrEmpty(serverTimezoneId) Then
          Try
            m_ServerTimeZone = TimeZoneInfo.FindSystemTimeZoneById(serverTimezoneId)
          Catch ex As Exception
            p.Trace.Log(ex, String.Format("Server timezone id [{0}] cannot be resolved on the client. Timezone shift is deactivated", serverTimezoneId), Nothing)
            m_ServerTimeZone = Nothing
          End Try
        End If
        If m_ServerTimeZone IsNot Nothing AndAlso Not m_ServerTimeZone.Equals(m_LocalTimeZone) Then
          'Get sql server timezone offset
          Dim currentSqlServerTZMinuteOffset As Integer = CInt(p.GetSQLValue("SELECT DATEDIFF(MINUTE, GETUTCDATE(), GETDATE())"))
          'Get current client timezone offset
          Dim currentClientTZMinuteOffset As Integer = CInt(m_LocalTimeZone.GetUtcOffset(DateTime.Now).TotalMinutes)
          If currentSqlServerTZMinuteOffset <> currentClientTZMinuteOffset Then
            m_ConversionRequired = True
            p.Trace.Log(String.Format("Server timezone [{0}] and client timezone [{1}] are not the same. Current utc offset [{2}] minutes. Timezone shift is activated", serverTimezoneId, m_LocalTimeZone.Id, currentSqlServerTZMinuteOffset), Nothing)
          Else
            p.Trace.Log(String.Format("Although server timezone [{0}] and client timezone [{1}] are not the same, they have equal current utc offset [{2}] minutes. Timezone shift is deactivated", serverTimezoneId, m_LocalTimeZone.Id, currentSqlServerTZMinuteOffset), Nothing)
          End If
        End If

        If m_ConversionRequired Then
          m_DateConversionPropertyNames = New HashSet(Of String)(StringComparer.InvariantCultureIgnoreCase)
          m_PropertyNames = New Dictionary(Of String, IConversionContextValidator)(StringComparer.OrdinalIgnoreCase)
          For i = 0 To tables(2).RowCount - 1
            Dim propertyName = tables(2).GetValueAsString(i, "Dimension_Code")
            Dim validatorTypeName = tables(2).GetValueAsString(i, "Dimension_CustomVarchar01")
            Dim requireDateConversion = tables(2).GetValueAsBoolean(i, "Dimension_CustomBit01")

            If String.IsNullOrEmpty(validatorTypeName.Trim) Then
              ' A Dimension_Code repeated, ignoring case, makes Add throw, leaving conversion on
              ' with partly filled maps.
              m_PropertyNames.Add(propertyName, Nothing)
            Else
              ' Without an assembly-qualified name only the calling assembly and mscorlib are
              ' searched, and an unknown name gives Nothing.
              Dim validatorType = Type.GetType(validatorTypeName, False, False)
              If validatorType IsNot Nothing Then
                ' The type needs a public (String, TimeZoneInfo, TimeZoneInfo) constructor and
                ' must implement IConversionContextValidator, or this throws.
                Dim validator As IConversionContextValidator = DirectCast(Activator.CreateInstance(validatorType, propertyName, m_ServerTimeZone, m_LocalTimeZone), IConversionContextValidator)
                m_PropertyNames.Add(propertyName, validator)
              Else
                Throw New ArgumentException(String.Format("Cannot create timezone conversion validator by type name: [{0}]", validatorTypeName))
              End If
            End If

            If requireDateConversion Then
              m_DateConversionPropertyNames.Add(propertyName)
            End If
          Next
        End If
      End If
    End Sub

  End Class
End Namespace
