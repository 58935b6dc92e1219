' Builds the start window's explorer item: the menus, the window caption and the status bar. It
' keeps a traffic and latency display current and runs license and password-expiry checks once
' layout completes. Traffic events only set a dirty flag. A 500 ms Windows Forms timer started in
' OnLayoutComplete consumes that flag and redraws the status bar on the main thread. OnLayout
' creates the status bar entries that UpdateTraffic later looks up by key. Closing the start item
' checks for other visible windows and flushes user settings, and then the timer and event sources
' are released.
Imports System
Imports System.ComponentModel
Imports System.Data.SqlClient
Imports Microsoft.VisualBasic
Imports System.Diagnostics
Imports System.Threading
Imports OblaTec.BW2Global
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Forms
Imports OblaTec.BW2Browser.Controls
Imports OblaTec.BW2Browser.Tools
Imports OblaTec.BW2Browser.Database
Imports OblaTec.BW2Browser.Messages
Imports System.Web.HttpUtility
Imports Nortavex


Namespace SystemSolution

    Public Class ExplorerBase
        Inherits OblaTec.BW2Browser.BusinessObjects.BusinessItem

        ''' <summary>
        ''' Shared trace source for connection-quality records; UpdateTraffic writes
        ''' critical-latency events here.
        ''' </summary>
        Private Shared ReadOnly tsConnectionStatistics As New TraceSource("Portal.Connection.Statistics")
        Private WithEvents m_App As Application
        Private WithEvents m_trafficUpdater As TrafficUpdater
        Private m_StatusProgressBar As OblaTec.BW2Browser.Tools.ProgressMenuItem
        Private m_UserSettingsItem As OblaTec.BW2Browser.BusinessObjects.BusinessItem
        Private m_AllowCloseWhileHavingCheckedOutAttachments As Boolean = False
        ''' <summary>
        ''' Dirty flag set by traffic events and cleared by UpdateTraffic; starting True makes the
        ''' first tick draw the counters even before any event arrives.
        ''' </summary>
        Private m_invalidateTraffic As Boolean = True
        ''' <summary>
        ''' Ticks every 500 ms once OnLayoutComplete starts it; OnClose disposes and clears it so it
        ''' cannot fire on a closed item.
        ''' </summary>
        Private WithEvents m_timerTraffic As New System.Windows.Forms.Timer()

        ''' <summary>
        ''' Empty name gives the short form: portal "Sales" with name "" yields "Sales - Nortavex
        ''' Prime", with name "u1" yields "Sales - Nortavex Prime - u1".
        ''' </summary>
        Private Shared m_CaptionKeyFormatFunc As Func(Of String, String, String) =
            Function(portalName As String, name As String) If(name = String.Empty, $"{portalName} - Nortavex Prime", $"{portalName} - Nortavex Prime - {name}")

        ''' <summary>
        ''' Replaces the shared formatter for every ExplorerBase instance; it takes effect at the
        ''' next OnLayout, its only caller.
        ''' </summary>
        Public Shared Sub RegisterCaptionKeyFormatFunc(func As Func(Of String, String, String))
            m_CaptionKeyFormatFunc = func
        End Sub

        Protected Overrides Sub OnCreate()
            ' Assigning the WithEvents fields here hooks their events; OnClose sets them to
            ' Nothing again, which unhooks them.
            m_App = Application
            ' für Wizard vom Oktober 2011
            Menus.Add("OpenAttachments", "OpenAttachments", "Wizard", "TTTOpenAttachments")
            Menus.Add("UserSettings", "UserSettings", "organize", "UserSettings")
            m_trafficUpdater = Application.TrafficUpdater
        End Sub

        Protected Overrides Sub OnLayout()
            MyBase.OnLayout()

            FillStatusBarInner()

            ' When the cached text equals the ID's string form, e.g. "42" for ID 42, no readable
            ' name is known and the caption uses the short form without a user part.
            Dim userName = Portal.Cache.GetItemTextMedium(Portal.User.ID)
            If userName = CStr(Portal.User.ID) Then
                userName = String.Empty
            End If

            Host.CaptionKey = m_CaptionKeyFormatFunc(Portal.Name, userName)

            ' Only a Windows Forms host is marked as main form; a missing host or another host
            ' type skips this.
            Dim winForm = TryCast(Host?.GetForm, WindowsForm)
            If winForm IsNot Nothing Then winForm.IsMainForm = True

            ' Calls the event handler directly to mark the traffic display dirty, so the next tick
            ' fills the entries just created.
            Me.m_trafficUpdater_UpdateTrafficEvent(Me.m_trafficUpdater)

        End Sub

        Private Sub FillStatusBarInner()
            ' Both keys are looked up later by UpdateTraffic: ConnectionData starts with the black
            ' picture for no latency data, and CommInfo holds the byte counters.
            Host.StatusBar.Add("ConnectionData", "", "buttonblack", "", False, 0)
            Host.StatusBar.AddSeparator()

            Host.StatusBar.Add("CommInfo", 270, "", "", 0)
            Host.StatusBar("CommInfo").CurrentCaption = "0KB/0KB"
            ' The cast requires CommInfo to be an InfoMenuItem, otherwise it throws during layout.
            CType(Host.StatusBar("CommInfo"), InfoMenuItem).Alignment = OblaTec.BW2Browser.Controls.TextAlignment.Left
        End Sub

        Private Function GetByteFormat(ByVal Value As Long) As String
            Dim c As String

            ' Divides by 1024 and formats with two decimals and group separators; cutting the last
            ' three characters drops the decimals, so 1536 bytes gives "1.50", then "1KB", and
            ' 2097152 bytes gives "2,048KB" in an English culture.
            c = Format(Value / 1024, "Standard")
            GetByteFormat = Left(c, Len(c) - 3) & "KB"
        End Function

        Protected Friend Overrides Sub OnMenuItemClickInternal(ByVal sender As OblaTec.BW2Browser.Tools.MenuItem, ByVal Button As MouseButtons)
            ' Children of OpenAttachments only react to a right click, which opens their popup;
            ' left clicks on them do nothing.
            If sender.Parent IsNot Nothing AndAlso sender.Parent.Key = "OpenAttachments" Then
                If Button = MouseButtons.Right Then sender.ShowPopUp()
            Else
                ' Top-level items without a parent are ignored, so their keys never reach the
                ' Select below.
                If sender.Parent Is Nothing Then Exit Sub

                Select Case sender.Key
                    Case Is = "UserSettings"
                        ShowUserSettingsWindow()
                    ' ActionsMenuButton clicks are swallowed and not passed on to the base class.
                    Case Is = "ActionsMenuButton"
                    Case Else
                        MyBase.OnMenuItemClickInternal(sender, Button)
                End Select
            End If
        End Sub


        <CallableAction(CallableActionMode.None)> _
        Sub ShowUserSettingsWindow()
            ' Reuses the open settings item and creates a new one only on first use or after it
            ' was closed; the cast throws if the created item is not UserPlattformSettings.
            If m_UserSettingsItem Is Nothing OrElse m_UserSettingsItem.IsClosed Then
                m_UserSettingsItem = CType(CreateItem("3c351950-dd2d-4189-bda7-2a050e55bf2f", False), UserPlattformSettings)
            End If

            m_UserSettingsItem.Show()
            'Abkapselung des CYRIVO-Kerns vom Winform-System
            m_UserSettingsItem.Host.GetForm.BringToFront()
            m_UserSettingsItem.Host.GetForm.Activate()
        End Sub

        ''' <summary>
        ''' Hook for derived classes, called by OnClose only for the start item; setting cancel to
        ''' True stops the close before the window check, cache flush or cleanup.
        ''' </summary>
        Protected Overridable Sub OnClosing(ByRef cancel As Boolean)
        End Sub

        Protected Overrides Sub OnClose(ByRef cancel As Boolean)
            If Application.StartItem Is Me Then

                OnClosing(cancel)

                Dim items As BusinessItem() = Me.Application.BusinessItems.GetWindowedItems

                ' Exits before the timer and event sources are released, so a cancelled close
                ' leaves the window fully working.
                If cancel Then Exit Sub

                ' Kleine Prüfung ob noch Netzwerk-Fenster da sind.. Problem:
                ' nur solange die anderen nicht kenden, das selber aufgerufen wird
                If items.Length > 1 Then
                    ' Starts from the total and subtracts each item that is null, hiding or
                    ' invisible, or whose form is disposed or hidden; an exception while checking
                    ' also counts as gone. Three windowed items with one hidden leave count at 2,
                    ' so the close is refused.
                    Dim i As Integer
                    Dim count As Integer = items.Length
                    For i = 0 To items.GetUpperBound(0)
                        Try
                            If items(i) Is Nothing OrElse items(i).m_Hiding OrElse Not items(i).Visible OrElse items(i).Host.GetForm.IsDisposed OrElse Not items(i).Host.GetForm.Visible Then
                                count -= 1
                            End If
                        Catch ex As System.Exception
                            count -= 1
                        End Try
                    Next i

                    ' More than one remaining window means others besides this one are open, so
                    ' the close aborts by throwing ItemsOpen.
                    If count > 1 Then Throw New OblaTec.BW2Global.BW2Exception("ItemsOpen")
                End If

                ' User settings are flushed only when the start item closes, and only after the
                ' open-window check has passed.
                Dim userSettingsCacheManager As IUserSettingsCacheManager = ContainerFactory.GetItem(Of IUserSettingsCacheManager)(Nothing)
                userSettingsCacheManager.Flush()
            End If

            ' wichtig, dass ein Timer beim Schließen nicht noch feuert, obwohl das Objekt
            ' bereits weg ist
            Me.m_timerTraffic.Dispose()
            Me.m_timerTraffic = Nothing

            ' Clearing the WithEvents fields detaches the traffic and application handlers, so
            ' later events no longer reach this instance.
            Me.m_trafficUpdater = Nothing

            Me.m_App = Nothing
        End Sub

        Private Sub m_trafficUpdater_UpdateTrafficEvent(ByVal traffic As TrafficUpdater) Handles m_trafficUpdater.UpdateTrafficEvent
            ' Only sets the flag; the redraw waits for the next tick, so a burst of events yields
            ' at most one update per 500 ms.
            If Me.Host Is Nothing Then Exit Sub
            Me.m_invalidateTraffic = True
        End Sub


        Protected Overrides Sub OnLayoutComplete()
            ' The timer starts before the early exit below, so the traffic display runs even when
            ' the start item has no host.
            Me.m_timerTraffic.Interval = 500
            Me.m_timerTraffic.Start()

            Dim form = Me.Portal.Application.StartItem.Host
            If form Is Nothing Then Exit Sub

            Dim interactive = ContainerFactory.GetItem(Of IInteractive)(Nothing)
            interactive.Init(Me.Portal.Application.StartItem)

            ' Drops a license entry left from an earlier layout; ShowLicenseWarningMessage adds
            ' fresh ones under the same key.
            If form.HasHistoryEntry("NortavexPrimeLicense") Then form.RemoveHistoryEntry("NortavexPrimeLicense")

            Dim licenseMessage As String
            ' The three warnings below appear only when this registry flag is set or the user
            ' holds this role, each only if its message is non-empty.
            If Me.Portal.RegistryEntryBoolean("ce8eab03-4e10-4543-8d73-46158fa1ff5c") OrElse Me.Portal.User.IsInRole("819a0c28-d301-4ba4-a4cd-eb82ff23618a") Then
                'API License Handling for Service Manager System

                licenseMessage = ClientLicenseChecker.Instance.GetLicenseWarning()
                If Not String.IsNullOrEmpty(licenseMessage) Then ShowLicenseWarningMessage(interactive, licenseMessage, $"License State: {ClientLicenseChecker.Instance.LicenseInfo.State.ToString}")

                licenseMessage = ClientLicenseChecker.Instance.GetLicenseWebUserThresholdWarning(Me)
                If Not String.IsNullOrEmpty(licenseMessage) Then ShowLicenseWarningMessage(interactive, licenseMessage, "web users quota warning")

                licenseMessage = ClientLicenseChecker.Instance.GetLicenseCampaignTargetThresholdWarning(Me)
                If Not String.IsNullOrEmpty(licenseMessage) Then ShowLicenseWarningMessage(interactive, licenseMessage, "campaign target quota warning")
            End If
            licenseMessage = ClientLicenseChecker.Instance.GetLicenseDbQuotaWarning(Me)
            ' The database quota dialog uses the same flag-or-role condition; when that fails or
            ' the message is empty, CheckDBQuote runs instead.
            If Not String.IsNullOrEmpty(licenseMessage) AndAlso (Me.Portal.RegistryEntryBoolean("ce8eab03-4e10-4543-8d73-46158fa1ff5c") OrElse Me.Portal.User.IsInRole("819a0c28-d301-4ba4-a4cd-eb82ff23618a")) Then
                ShowLicenseWarningMessage(interactive, licenseMessage, $"License State: {ClientLicenseChecker.Instance.DatabaseQuotaState.ToString}")
            Else
                'uses CurrentLicenseWarningMessage from client record
                Portal.CheckDBQuote()
            End If


            ' Prüfung ob Passwort abgelaufen ist
            If Portal.RegistryEntryBoolean("8d81480a-d028-4b96-a9b6-9ead2d20ae47") Then
                ' Wenn das Authentication Type bei den Portal Eigenschaften "Certificates" ist,
                ' wird die Passwortablaufsprüfung ignoriert
                If String.Compare(Portal.Application.AuthenticationType, "Certificates") = 0 Then Exit Sub

                ' Expiry is the password date plus the configured day count, or 180 when the entry
                ' is missing or not an integer; under the default, a password set 200 days ago is
                ' expired.
                Dim dt As Date = CDate(Portal.User.GetPropertyValue("User_PasswordDate"))
                Dim dtDays As Integer = 180
                Dim sRegEntry As String = Portal.RegistryEntry("9d826386-1ccc-44e5-a7ba-6260b5ed9550")
                Try
                    dtDays = Integer.Parse(sRegEntry)
                Catch ex As Exception
                    dtDays = 180
                End Try

                ' If the user completes the change dialog, nothing further happens.
                If dt.AddDays(dtDays) < DateTime.Now Then
                    ' Das Dialogfenster zum Ändern des Passworts anzeigen
                    If m_Portal.CreateItem("8b2eed10-6d30-4a1a-b03d-c1b32523cbf6", False).ShowDialog() = BusinessItem.BW2DialogResult.OK Then
                        Exit Sub
                    Else
                        ' Otherwise a PasswordExpired notification for this session is posted
                        ' asynchronously inside a committed transaction script.
                        Using script As DBScript = Me.Portal.CreateDBScript
                            script.AddBeginTransaction()
                            script.AddCommitAllTransactionsOnExecute()
                            Me.Portal.PostServerEvent(script, ServerEventEnum.AsyncNotificationEvent, Long.MaxValue, Long.MaxValue, 0, Me.Portal.SessionID, "PasswordExpired", "")
                            script.Execute()
                        End Using
                        Exit Sub
                    End If
                End If
            End If
        End Sub

        Private Sub ShowLicenseWarningMessage(interactive As IInteractive, licenseMessage As String, stateMessage As String)
            ' Each warning is traced with the user name, kept in host history under the key
            ' OnLayoutComplete clears, and shown as an exclamation dialog.
            Portal.Trace.Log($"License info for user {Portal.User.Name}: {licenseMessage} , {stateMessage}", Nothing)
            Me.Host.AddHistoryEntry("NortavexPrimeLicense", licenseMessage, "msgbox1", 0L, "", False, 0, 0L)
            Dim info = New ShowInformationInfo With {
                    .Message = licenseMessage,
                    .Title = "NortavexPrimeLicenseInfo",
                    .IsExclamation = True
                }
            interactive.ShowInformation(info)
        End Sub

        Private Sub m_timerTraffic_Tick(sender As Object, e As EventArgs) Handles m_timerTraffic.Tick
            Try
                ' Ticks can still arrive while the item closes; closed items skip the update, and
                ' every exception is swallowed so the timer keeps running.
                If Me.IsClosed Then Exit Sub

                ' ist eine Invalidierung fällig - bzw. Update zur Tick-Zeit?
                If Me.m_invalidateTraffic Then
                    ' wenn wir im korrekten Thread stehen, updaten wir direkt
                    ' andernfalls erfolgt das über eine Control.InvokeMethdo.
                    ' Dies ist notwendig, da es denkbar ist, dass wir eigentlich
                    ' im Hauptthread stecken, uns jedoch eine andere Business
                    ' Item Instance "durchzwängt" und unsere interne Visual Collection
                    ' gerade iteriert (beispielhaft in IsChild).
                    '
                    ' Hiermit garantieren wir, dass der Traffic stets einheitlich
                    ' geupdated wird

                    If Me.m_trafficUpdater.IsMainThread() Then
                        UpdateTraffic()
                    Else
                        Me.Application.Invoke(New MethodInvoker(AddressOf UpdateTraffic), Nothing)
                    End If
                End If
            Catch

            End Try
        End Sub

        Private Sub UpdateTraffic()
            ' Clearing the flag before drawing means an event during the redraw sets it again and
            ' triggers another update on the next tick.
            Try
                ' die Invalidierung ist erledigt!
                Me.m_invalidateTraffic = False

                If Me.Host IsNot Nothing Then
                    ' wir updaten nur, wenn auch ein Host existiert, schließlich entsteht 
                    ' valider Traffic an dieser Stelle zu 100 Prozent!

                    If Me.Host.StatusBar.Exists("CommInfo") Then


                        Dim sent As String = GetCaptionByKey("Sent")
                        Dim received As String = GetCaptionByKey("Received")
                        Dim cacheInfo As String = ""
                        If Me.Portal.User.IsSolutionDeveloper Then
                            cacheInfo = ", Cache: " & Me.Portal.Cache.GetInMemoryCacheCount()
                        End If
                        ' Caption reads like "Sent: 12KB, Received: 340KB", with localized labels
                        ' from GetCaptionByKey and cache info only for solution developers.
                        Me.Host.StatusBar("CommInfo").CurrentCaption = sent & ": " & GetByteFormat(Me.m_trafficUpdater.BytesSent) & ", " & received & ": " & GetByteFormat(Me.m_trafficUpdater.BytesReceived) & cacheInfo

                        ' Latency colouring runs only while this registry flag is on; otherwise
                        ' ConnectionData keeps its current picture.
                        If Me.Portal.RegistryEntryBoolean("f1ea796b-dbfd-48ed-8a27-f15cc2bab4e9") Then
                            ' Traffic Quality Status
                            If Me.m_trafficUpdater.HasEnoughSamples() Then
                                ' wir haben genug Samples, um eine Statistik zu fahren
                                Dim averageLatency As Double = Me.m_trafficUpdater.AverageLatency
                                ' Average above 140 is red, above 90 yellow, else green: 95 gives
                                ' yellow, 150 red.
                                Dim desiredImage As String = "buttongreen"
                                If averageLatency > 140 Then
                                    ' Logs only when variance is below the square of a quarter of
                                    ' the average, i.e. the deviation stays under 25 percent:
                                    ' average 200 gives a limit of 2500, so variance 1600 logs and
                                    ' 3600 does not.
                                    desiredImage = "buttonred"
                                    ' in diesem Fall finden wir eine Einstellung kritisch, die krasse
                                    ' Abweichungen darstellt --> Loggen!
                                    If Me.m_trafficUpdater.LatencyVariance < Math.Pow(0.25 * averageLatency, 2) Then
                                        ' Ziemlich geil: Abweichung weniger als 25 %. Das sind aber auch nur
                                        ' grob Heuristiken
                                        tsConnectionStatistics.TraceEvent(TraceEventType.Critical, 1, "Critical latency: average {0}, variance {1}", averageLatency, Me.m_trafficUpdater.LatencyVariance)
                                    End If
                                ElseIf averageLatency > 90 Then
                                    desiredImage = "buttonyellow"
                                End If

                                Me.Host.StatusBar("ConnectionData").PictureID = desiredImage
                                Dim formatKey As String = Me.GetCaptionByKey("ConnectionLatencyDetailsFormatString")
                                ' The localized format string receives last latency, average,
                                ' deviation and last measurement as arguments 0 to 3.
                                Me.Host.StatusBar("ConnectionData").SetToolTipTextKey(String.Format(formatKey, Me.m_trafficUpdater.LastLatency, averageLatency, Me.m_trafficUpdater.LatencyDeviation, Me.m_trafficUpdater.LastMeasurement))
                            Else
                                ' Too few samples restore the initial state: black picture and a
                                ' no-data tooltip.
                                Me.Host.StatusBar("ConnectionData").PictureID = "buttonblack"
                                Me.Host.StatusBar("ConnectionData").SetToolTipTextKey("ConnectionLatencyNoDataCollected")
                            End If
                        End If

                        Me.Host.StatusBar.Refresh()
                    End If
                End If


            Catch

            End Try

        End Sub

        Protected Overrides Sub OnFillToolBar()
            MyBase.OnFillToolBar()
        End Sub

        <CallableAction(CallableActionMode.None)>
        Public Sub SolutionImport()
            ' The portal item opened for the wizard is closed in Finally, even when the import
            ' throws.
            Dim portalItem As Portal = CType(OpenItem(Me.Portal.GUID, OpenStyle.Normal), Portal)
            Try
                Dim wizard As New SolutionImportWizard(portalItem)
                wizard.SolutionImport()
            Finally
                portalItem.Close()
            End Try
        End Sub
    End Class

    Public Class FolderBase
        Inherits OblaTec.BW2Browser.BusinessObjects.BusinessItem

        Protected Overrides Sub OnCreate()
            ' Prefix plus the item GUID gives each folder its own translation code, set once at
            ' creation.
            Me.Properties("Translation_Code").Value = "AttachmentCategory_" & Me.GUID
        End Sub
    End Class
End Namespace
