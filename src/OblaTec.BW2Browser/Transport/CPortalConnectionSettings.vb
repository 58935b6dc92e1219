Namespace Transport
    ''' <summary>
    ''' How to reach the customer portal: its base address and the credentials of the user who
    ''' logged in to this portal. An empty base address leaves the connection unconfigured.
    ''' </summary>
    Public Class CPortalConnectionSettings
        Public Property BaseUrl As String = ""
        Public Property UserName As String = ""
        Public Property Password As String = ""
        ''' <summary>The access token the login returned for the customer portal, if any.</summary>
        Public Property Token As String = ""
        ''' <summary>When Token stops being valid.</summary>
        Public Property TokenExpiration As Date
    End Class
End Namespace
