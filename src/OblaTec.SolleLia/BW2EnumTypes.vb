Namespace Global.OblaTec.BW2Global
''' <summary>
''' Fixed codes stay below &amp;H200. From &amp;H200 to &amp;H87FF the Custom and Service ranges
''' follow each other with no gap, and each range ends at its own Last member.
''' </summary>
Public Enum ServerEventEnum
    LockEvent = 1
    UnlockEvent = 2
    LoginEvent = 3
    LogoutEvent = 4
    ShuttingDownEvent = 6
    ImmediateShutdownEvent = 7
    StartingUpEvent = 8
    UpAndRunningEvent = 9
    CreateEvent = 10
    UpdateEvent = 11
    DeleteEvent = 12
    ParentPropertyChangedEvent = 13
    RefreshRelatedItemEvent = 14
    HierarchyChangedEvent = 15
    ShuttingDownEvent_SaveAndClose = 16
    AsyncNotificationEvent = 18
    OpenItemNotification = 20
    BrowseNotification = 21
    TracingConfigurationRequest = 25
    TracingConfigurationResponse = 26
    ItemReadEvent = 32
    ItemUnreadEvent = 33
    CustomBroadcastNotification = &H200
    LastCustomBroadcastNotification = &H3FF
    CustomSpecificUpdateEvent = &H400
    LastCustomSpecificUpdateEvent = &HFFF
    CustomSpecificNotification = &H1000
    LastCustomSpecificNotification = &H1FFF
    CustomNotification = &H2000
    LastCustomNotification = &H7FFF
    ''' <summary>
    ''' Two names share &amp;H8000 and two share &amp;H8400, so ToString of either value may
    ''' return either name.
    ''' </summary>
    ServiceNotificationOut = &H8000
    ServiceNotificationOutMessage = &H8000
    LastServiceNotificationOut = &H83FF
    ServiceNotificationIn = &H8400
    ServiceNotificationInMessage = &H8400
    LastServiceNotificationIn = &H87FF
End Enum

Public Enum LogonErrorCode
    PortalLockedForMaintenance = 1
    UnknownUser = 2
    PasswordExpired = 3
    InvalidPassword = 4
End Enum


''' <summary>
''' Members are numbered from 0 implicitly, so inserting one renumbers every member after it.
''' </summary>
Public Enum LicenseState
    Unknown
    Invalid
    InvalidMacAddress
    InvalidPortalGuid
    InvalidPeriod
    InGracePeriod
    Valid
End Enum

Public Enum LicenseLeaseStatus
    Unknown
    Granted
    Denied
    AlreadyLeased
    Released
    AlreadyReleased
End Enum

Public Enum TrackMutationType As Byte
    None = 0
    NoTracking = 1
    LastMutationOnly = 2
    Version = 3
    Mutation = 4
    Historize = 5
End Enum

Public Enum StorageRestriction As Byte
    Unrestricted = 0
    LeadingStorage = 1
    NonLeadingStorage = 2
    ''' <summary>
    ''' Writes a row whether or not it exists yet; carried out like Unrestricted.
    ''' </summary>
    Upsert = 3
End Enum

Public Enum DBMutationType As Byte
    Create = 0
    Change = 1
    Delete = 2
End Enum

''' <summary>
''' Converter writes this value as a one-byte type tag, so existing numbers must not change.
''' Only tByteArray, tString and tUniqueID are read back.
''' </summary>
Public Enum DataTypeEnum As Byte
    'int64
    tLong = 0
    'int32
    tInteger = 1
    'int16
    tShort = 2
    'byte
    tByte = 3
    'bool
    tBoolean = 4
    'double
    tDouble = 5
    'decimal
    tDecimal = 6
    'date
    tDate = 7
    'string
    tString = 8
    'byte[]
    tByteArray = 9
    'uniqueID
    tUniqueID = 10
    'marks the end of a stream of typed values
    EndOfStream = 255
End Enum

''' <summary>
''' NonEmpty is 0 here but 1 in DBCondition, so values cannot be cast between the two enums.
''' </summary>
Public Enum CheckType As Byte
    ''' <summary>
    ''' Check only if the value of a given column is NonEmpty
    ''' </summary>
    NonEmpty = 0
    ''' <summary>
    ''' Check only if the value of a given column is Empty
    ''' </summary>
    Empty = 1
    ''' <summary>
    ''' Perform an actual comparison canceling the update if the ComparisonExpression evaluates to false.
    ''' </summary>
    CompareValue = 2
End Enum

''' <summary>
''' Numbering starts at 1, so an unset value of 0 matches no member.
''' </summary>
Public Enum DBCondition As Byte
    ''' <summary>
    ''' Checks if Value is NOT Empty
    ''' </summary>
    NonEmpty = 1
    ''' <summary>
    ''' Checks if Value is Empty
    ''' </summary>
    Empty = 2
    ''' <summary>
    ''' Checks if the query, given that it does NOT return any tuples, returns MORE than one row
    ''' </summary>
    OneRow = 3
    ''' <summary>
    ''' Compares the Values of a column with a given value using a given comparison type
    ''' </summary>
    CompareValue = 4
End Enum

Public Enum DatabaseQuotaLicenseState
    Unknown
    Invalid
    InGracePeriod
    Valid
    Disabled
End Enum

Public Interface LogWriter
    Sub log(ByVal s As String)
    Sub logError(ByVal s As String)
End Interface 'LogWriter

Namespace Security

    ''' <summary>
    ''' Each of these three enums has None at 0, which is the default, and its first method at 1.
    ''' </summary>
    Public Enum CompressionMethod
        None = 0
        DeflateCompression
        GZip
    End Enum

    Public Enum EncryptionMethod
        None = 0
        RC2_128Bit
        ''' <summary>the 128-bit method under the name the login and the server use; the login
        ''' sends the encrypted 20-byte salt as 27 bytes, which this method gives</summary>
        AES128 = RC2_128Bit
        ''' <summary>AES with a 256-bit key</summary>
        Aes
        ''' <summary>the method the portal is set to use</summary>
        Portal
    End Enum

    Public Enum MessageAuthenticationMethod
        None = 0
        SHA1
        HmacSha256
    End Enum

End Namespace
End Namespace
