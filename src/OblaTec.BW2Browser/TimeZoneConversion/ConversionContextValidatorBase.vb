' Base for validators that decide, per table row or per property set, whether time zone conversion
' applies to one property; it stores that property name and both time zones for subclasses.
Imports OblaTec.BW2Browser.BusinessObjects

Namespace TimeZoneConversion
  Public MustInherit Class ConversionContextValidatorBase
    Implements IConversionContextValidator

    Protected propertyName As String
    Protected serverTimeZone As TimeZoneInfo
    Protected clientTimeZone As TimeZoneInfo

    Public MustOverride Function IsRequired(t As TableAccessor, index As Integer) As Boolean Implements IConversionContextValidator.IsRequired

    Public MustOverride Function IsRequired(properties As BusinessProperties, valueKind As ContextValidatorValueKind) As Boolean Implements IConversionContextValidator.IsRequired

    ''' <summary>
    ''' TimeZoneConverter creates subclasses by reflection with exactly these three arguments, so
    ''' derived types need a matching public constructor.
    ''' </summary>
    Public Sub New(propertyName As String,
                   serverTimeZone As TimeZoneInfo,
                   clientTimeZone As TimeZoneInfo)
      Me.clientTimeZone = clientTimeZone
      Me.serverTimeZone = serverTimeZone
      Me.propertyName = propertyName
    End Sub

  End Class
End Namespace
