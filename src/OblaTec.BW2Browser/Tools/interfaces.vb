' Declares service contracts and small value types used by tools: picture resizing for bitmaps and
' byte arrays, avatar loading, cube refresh and notification creation. It also holds enums for
' hierarchy drag-and-drop and a structure describing one filter. The services are interfaces, so
' callers depend on them without naming a concrete class.
Imports System.Drawing
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Database
Imports Nortavex.ObjectModel


Namespace Tools

    Public Interface IPictureResizingService
        Function Resize(ByVal bitmap As Bitmap, ByVal width As Integer, ByVal height As Integer, ByVal mode As PictureResizingMode) As Bitmap
        ''' <summary>
        ''' The byte-array overload also takes an ImageFormatMode, which the Bitmap overload lacks.
        ''' </summary>
        Function Resize(ByVal content As Byte(), ByVal width As Integer, ByVal height As Integer, ByVal mode As PictureResizingMode, ByVal formatMode As ImageFormatMode) As Byte()

    End Interface

    ''' <summary>
    ''' Stored as Byte: KeepOriginalImageFormat is 0, the default, so an unset value keeps the
    ''' format.
    ''' </summary>
    Public Enum ImageFormatMode As Byte
        KeepOriginalImageFormat = 0
        ConvertToPng = 1
    End Enum

    Public Interface IObjectPictureLoader
        Function LoadAvatar(ByVal itemId As Long, ByVal roleDimensionId As Long, ByVal avatarWidth As Integer, ByVal avatarHeight As Integer) As Bitmap
    End Interface

    Public Interface ICubeRefreshService
        Sub RefreshCube(ByVal cubeId As Long)
    End Interface

    Public Interface INotificationService
        ''' <summary>
        ''' Each TryCreate method returns an ItemUniqueId and comes in two forms, one of which also
        ''' takes a DBScript from the caller. The recipient is an explicit item, the current user or
        ''' the system administrator.
        ''' </summary>
        Function TryCreateNotification(ByVal recipient As ItemUniqueId, ByVal notificationParameters As NotificationParameters) As ItemUniqueId
        Function TryCreateNotification(ByVal dbs As DBScript, ByVal recipient As ItemUniqueId, ByVal notificationParameters As NotificationParameters) As ItemUniqueId
        Function TryCreateCurrentUserNotification(ByVal notificationParameters As NotificationParameters) As ItemUniqueId
        Function TryCreateCurrentUserNotification(ByVal dbs As DBScript, ByVal notificationParameters As NotificationParameters) As ItemUniqueId
        Function TryCreateSystemAdministratorNotification(ByVal notificationParameters As NotificationParameters) As ItemUniqueId
        Function TryCreateSystemAdministratorNotification(ByVal dbs As DBScript, ByVal notificationParameters As NotificationParameters) As ItemUniqueId
    End Interface

#Region "BW2Type for Hierarchical structure"
    Public Enum DropUpdateType
        Order = 1
        Parent = 2
        ParentPath = 3
    End Enum

    Public Enum DropIntention
        DropAsLastChild = 1
        DropAfter = 2
        DropBefore = 3
        DropAsFirstChild = 4
    End Enum

#End Region

    ''' <summary>
    ''' Stored as Byte, so the eight operators take values 0 through 7 in declaration order;
    ''' likemid, for example, is 6.
    ''' </summary>
    Public Enum FilterOperator As Byte
        equal
        bigger
        biggerequal
        smaller
        smallerequal
        likebegin
        likemid
        likeend
    End Enum

    ''' <summary>
    ''' Holds an index, an operator and a text value with two switches. As a Structure it is copied
    ''' on assignment, so editing a copy leaves the original unchanged, and with no access modifier
    ''' it is Friend.
    ''' </summary>
    Structure FilterStructure
        Public Index As Integer
        Public [Operator] As FilterOperator
        Public Value As String
        Public Complement As Boolean
        Public UseValueFormat As Boolean
    End Structure
    
End Namespace
