''' <summary>
''' Shared millisecond timeouts for table and single-value fetches and DB commands, plus a flag that
''' makes table fetches use snapshot isolation.
''' </summary>
Public Class PortalSettings
    Public Shared TimeoutPerTable As Integer = 20000
    Public Shared TimeoutPerTableStatement As Integer = 5000
    Public Shared TimeoutPerTableTry As Integer = 30000
    Public Shared TimeoutPerGetValue As Integer = 5000
    Public Shared TimeoutPerGetValueTry As Integer = 30000
    Public Shared TimeoutPerGetValueStatement As Integer = 2000
    Public Shared TimeoutPerDBCommand As Integer = 40000
    Public Shared GetTablesAsSnapShot As Boolean = True
End Class
