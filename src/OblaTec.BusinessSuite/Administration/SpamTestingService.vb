' Wraps one SpamTesting instance for the given portal and answers spam checks through it. Before a
' check, it reloads the whitelisting flag and the email domain list from registry settings, but at
' most once per refresh period, which is two minutes unless changed. Each check then gets a
' cancellation token that fires after one minute, and the call is passed on to the wrapped
' instance.
Namespace Administration
    Public Class SpamTestingService
        Implements ISpamTesting
        Implements IDisposable

        Private portal As BW2Browser.Portal
        Private instance As SpamTesting
        ''' <summary>
        ''' Starts at DateTime.MinValue, so the first IsSpam call always refreshes the cached data.
        ''' </summary>
        Private nextRefresh As DateTime
        Private refreshPeriod As Integer

        Public Sub New(portal As BW2Browser.Portal)
            Me.portal = portal
            RefreshPeriodInMinutes = 2
            instance = New SpamTesting(portal)
        End Sub

        Public Property RefreshPeriodInMinutes As Integer
            Get
                Return refreshPeriod
            End Get
            Set(value As Integer)
                refreshPeriod = value
            End Set
        End Property

        Public Function IsSpam(emailFrom As String, userID As Long, subject As String, body As String, header As String) As SpamTesting.SpamResult Implements ISpamTesting.IsSpam
            If (nextRefresh < DateTime.Now) Then
                Me.instance.WhitelistingEnabled = Nortavex.Business.Constants.Activities.Registry.SpamWhiteListEnabled.Value
                Dim domains = Nortavex.Business.Constants.Activities.Registry.EmailDomains.Value
                ' A missing setting is turned into an empty string first, so Split is never called
                ' on Nothing.
                If (domains Is Nothing) Then
                    domains = String.Empty
                End If
                ' Both semicolons and commas separate domains in the setting.
                Me.instance.Domains = domains.Split(";"c, ","c)
                Me.instance.RefreshCachedData()
                ' The next reload is scheduled from the current time; with the default period of
                ' 2, calls in the next two minutes reuse the cached data.
                nextRefresh = DateTime.Now.AddMinutes(RefreshPeriodInMinutes)
            End If
            ' Timeout of 1 minute is used.
            Using timeoutCancellationTokenSource As New System.Threading.CancellationTokenSource()
                ' The token source starts counting when this call starts and is disposed as soon
                ' as IsSpam returns.
                timeoutCancellationTokenSource.CancelAfter(TimeSpan.FromMinutes(1))
                Me.instance.TimeoutToken = timeoutCancellationTokenSource.Token
                Return Me.instance.IsSpam(emailFrom, userID, subject, body, header)
            End Using
        End Function


        Public Sub Dispose() Implements IDisposable.Dispose
            instance = Nothing
        End Sub
    End Class
End Namespace
