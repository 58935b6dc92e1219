' Chooses a telephony provider for the interactive client and routes calls through it. At
' construction it reads a registry value: the callto provider is used only when a callto URL
' handler is registered, and the TAPI provider only when a TAPI line named in the user's
' per-computer setting can be opened. Outgoing calls get a call handler matching that provider.
' For TAPI, line events raise a shared popup alert for incoming calls and record Received, Taken,
' Missed and Disconnected events in a repository. Clicking the popup creates a telephone call
' activity and answers the call. Popups are matched to calls by call Id through
' PopupNotificationData equality.
Imports JulMar.Atapi
Imports Nortavex.Business.CRM.Activity.Phone
Imports Nortavex.Business.Constants
Imports Nortavex.Controls.Explorer
Imports Nortavex.Diagnostics
Imports Nortavex.Diagnostics.Extensions
Imports Nortavex.BW2Client.Extensions

Imports OblaTec.BW2Browser
Imports OblaTec.BW2Browser.BusinessObjects

Namespace Activities
    Public Class TelephoneHandler
        Implements IDisposable, ITelephoneHandler

        ''' <summary>
        ''' Used when the popup timeout registry value is 0.
        ''' </summary>
        Const DefaultPopupTimeoutInSeconds = 20
        Private m_App As OblaTec.BW2Browser.Application
        Private ReadOnly Property Portal As OblaTec.BW2Browser.Portal
            Get
                Return m_App.Portal
            End Get
        End Property

        ''' <summary>
        ''' Shared by every instance and by the shared methods, so all trace output goes to one
        ''' source.
        ''' </summary>
        Private Shared ts As New TraceSource("Client.Tapi")

        Public Sub New()
            ' Providers are registered only in interactive sessions; Dispose tears down TAPI under
            ' the same condition.
            m_App = Application.CurrentInstance
            If m_App.Interactive Then
                Register()
            End If
        End Sub

        Private WithEvents myTAPI As TapiManager
        Private WithEvents myLine As TapiLine

        ''' <summary>
        ''' There is a small delay before closing the popup to absorb quick successive
        ''' answered calls and calls on hold. This delay allow sequences like this without
        ''' raising and suppressing a popup for call notification:
        '''   Dial-Call on-hold-ringing-hang-On-hold-resume-hange
        '''   1) raise the popup on ringing
        '''   2) close the popup on the answered because the popup will not have a chance to show-up
        '''   3) re-open the popup on hold
        '''   4) close the popup on resume (answered)
        ''' </summary>
        ''' <remarks></remarks>
        Private Shared alert As New PhoneCallAlert()

        ''' <summary>
        ''' Starts at None so CanCall is False until Register picks a working provider.
        ''' </summary>
        Private m_Provider As PhoneProvider = PhoneProvider.None

        ''' <summary>
        ''' Assigned only when the TAPI provider is chosen; the line event handlers and popup
        ''' callbacks use it.
        ''' </summary>
        Private callEventsRepository As IPhoneCallEventsRepository = Nothing

        Private ReadOnly Property HasCallToRegistered As Boolean
            Get
                Try
                    ' The per-user class key is checked first, then the machine-wide one. Any
                    ' non-null default value counts as a registered callto handler.
                    Dim handlerKey As Object = My.Computer.Registry.GetValue("HKEY_CURRENT_USER\Software\Classes\callto", "", Nothing)
                    If handlerKey Is Nothing Then
                        handlerKey = My.Computer.Registry.GetValue("HKEY_CLASSES_ROOT\callto", "", Nothing)
                    End If
                    HasCallToRegistered = handlerKey IsNot Nothing
                Catch ex As Exception
                    ' After an exception the property returns False, the default Boolean value, so
                    ' the callto provider is not selected.
                    OblaTec.BW2Browser.Portal.CurrentInstance.Trace.Log(ex, Nothing)
                End Try
            End Get
        End Property

        Private Sub Register()
            ' Register is a no-op while a TapiManager exists. UnregisterTapi clears the field,
            ' which allows registering again.
            If MyTAPI IsNot Nothing Then
                ts.Warning1("TAPI has already been registered")
                Exit Sub
            End If
            ' Any configured provider that cannot be used leaves m_Provider at None, and
            ' CreateCallHandler then returns a DummyPhoneHandler.
            m_Provider = PhoneProvider.None

            If Nortavex.Business.Constants.Common.Registry.TelephoneHandler.ValueId = Nortavex.Business.Constants.Common.Dimensions.TelephoneHandlerCallTo.Id Then
                If HasCallToRegistered Then
                    m_Provider = PhoneProvider.CallTo
                End If
            ElseIf Nortavex.Business.Constants.Common.Registry.TelephoneHandler.ValueId = Nortavex.Business.Constants.Common.Dimensions.TelephoneHandlerTapi.Id Then
                Try
                    OpenTapiLine()
                    ' OpenTapiLine returns without setting myLine when initialization fails, when
                    ' no address is configured or when no matching line opens. All of these cases
                    ' leave the provider at None.
                    If myLine IsNot Nothing Then
                        callEventsRepository = Nortavex.ContainerFactory.GetItem(Of IPhoneCallEventsRepository)(Nothing)
                        m_Provider = PhoneProvider.Tapi
                    Else
                        ts.Warning1("Tapi line is either not defined or could not be openned")
                    End If
                Catch ex As Exception
                    ts.Error1(ex, "Registration of the Telephone Handler failed")
                End Try
            End If
        End Sub

        Private Sub OpenTapiLine()
            myTAPI = New TapiManager("NortavexPrime.Phone.Handler")
            ' When Initialize fails, myTAPI stays assigned. GetAddresses still enumerates it, and
            ' Register will not retry.
            If Not myTAPI.Initialize() Then
                ts.Error1("TAPI manager could not be initialized")
                Exit Sub
            End If
            ts.Verbose0(String.Format("Found {0} TAPI lines", myTAPI.Lines.Count()))

            Dim preferredAddress As String = m_App.Portal.User.GetPlattformSetting("Computer_TelephoneAddresses", Infos.User.PlattformSettingLevel.PortalComputer)
            If String.IsNullOrEmpty(preferredAddress) Then
                ts.Information0("No telephone address is registered in user settings")
                Exit Sub
            End If

            ts.Verbose0(String.Format("The following telephone address is registered in user settings: [{0}]. Trying to open the TAPI line....", preferredAddress))

            Dim activeLine As TapiLine = Nothing
            For Each aLine As TapiLine In myTAPI.Lines
                If preferredAddress.IndexOf(aLine.Name, StringComparison.InvariantCultureIgnoreCase) >= 0 Then
                    If Not aLine.Capabilities.SupportsVoiceCalls Then
                        ts.Warning1(String.Format("Preferred TAPI Line [{0}] does not support voice call. Falling back to the next preferred line....", aLine.Name))
                    Else
                        Try
                            ts.Verbose0(String.Format("Openning TAPI line [{0}] ....", aLine.Name))
                            ' The line is opened with every media mode it reports, not only voice.
                            aLine.Open(aLine.Capabilities.MediaModes)
                            ts.Information0(String.Format("TAPI line [{0}] is opened.", aLine.Name))
                            activeLine = aLine
                        Catch ex As Exception
                            ts.Error1(ex, String.Format("Failed to open TAPI line [{0}]. Trying the next line....", aLine.Name))
                            ' An open failure moves on to the next matching line. Exit For is
                            ' reached only after a successful open, so the first line that opens
                            ' wins.
                            Continue For
                        End Try
                        Exit For
                    End If
                End If
            Next
            ' Assigning the WithEvents field wires MyLine_NewCall and MyLine_CallStateChanged to
            ' the opened line; Nothing leaves no line events connected.
            MyLine = activeLine
        End Sub

        Private Sub UnregisterTapi()
            If myTAPI IsNot Nothing Then
                Try
                    myTAPI.Shutdown()
                Catch ex As Exception
                    ts.TraceEvent(TraceEventType.Warning, 1, "Failed to shutdown TAPI: {0}", ex.Message)
                End Try
                ' Clearing the field lets Register run again even when Shutdown failed.
                myTAPI = Nothing
            End If
        End Sub


#Region "Tracing the state"

        ''' <summary>
        ''' Shared diagnostic that logs each address status of the application's current line. Every
        ''' exception inside is swallowed, so it can be called at any time.
        ''' </summary>
        Public Shared Sub TraceCurrentLineState()
            Dim ApplicationHandler = TryCast(Application.CurrentInstance.TelephoneHandler, TelephoneHandler)
            If ApplicationHandler IsNot Nothing Then
                Dim CurrentLine = ApplicationHandler.myLine
                Try
                    If CurrentLine Is Nothing Then
                        ts.TraceEvent(TraceEventType.Verbose, 1, "TAPI line is null")
                        Exit Sub
                    End If
                    If CurrentLine.Addresses Is Nothing OrElse CurrentLine.Addresses.Count = 0 Then
                        ts.TraceEvent(TraceEventType.Verbose, 1, "TAPI line [{0}] has no addresses", CurrentLine.Name)
                        Exit Sub
                    End If
                    For Each theAdress As TapiAddress In CurrentLine.Addresses
                        ts.TraceEvent(TraceEventType.Verbose, 1, "TAPI line [{0}] address [{1}] has the following status: {2}", CurrentLine.Name, theAdress.Address, theAdress.Status)
                    Next
                Catch
                    'just absorb potential errors
                End Try
            End If
        End Sub

#End Region

#Region "Telephone Handler Interface"

        Public Overridable Function CanCall() As Boolean Implements ITelephoneHandler.CanCall
            ' Only the callto and TAPI providers allow calls. None, including every failed
            ' registration, does not.
            Return m_Provider <> PhoneProvider.None
        End Function

        Public Sub CreateOutgoingCall(ByVal Number As String) Implements ITelephoneHandler.CreateOutgoingCall

            CreateOutgoingCall(Number, Nothing)
        End Sub

        Public Sub CreateOutgoingCall(ByVal Number As String, ByVal Item As BusinessItem) Implements ITelephoneHandler.CreateOutgoingCall
            Try
                Dim TempItem As BusinessItem = Nothing

                If Item IsNot Nothing Then
                    ' With a parent item, the outgoing call is created through that item rather
                    ' than the application.
                    TempItem = Item.CreateItem(m_App.Portal.OutgoingCallBusinessObjectGUID, False)
                Else
                    TempItem = m_App.CreateItem(m_App.Portal.OutgoingCallBusinessObjectGUID, False)
                End If
                ' Activity_To keeps the number as given; only the number passed to Connect is
                ' converted.
                TempItem.Properties.Item("Activity_To").Value = Number

                ' The outgoing-call business object must implement ITelephoneHandlerConsumer,
                ' otherwise CType throws and the error is shown in the message box.
                Dim TempConsumer As ITelephoneHandlerConsumer = CType(TempItem, ITelephoneHandlerConsumer)

                Dim TempHandler As IPhoneCallHandler = CreateCallHandler()
                TempConsumer.AssignCallHandler(TempHandler)
                ' The item is shown with its handler attached before dialing starts.
                TempItem.Show()

                'convert number into a valid one for calling
                Number = PhoneNumberToCallableNumber(Number)

                TempHandler.Connect(Number)
            Catch ex As Exception
                ts.TraceEvent(TraceEventType.Error, 1, "Failed to create an outgoing call: {0}", ex.Message)
                ' Failures are both traced and shown to the user; nothing is rethrown.
                MsgBox(ex.Message)
            End Try
        End Sub

        Shared Function PhoneNumberToCallableNumber(ByVal Number As String) As String
            ' Conversion happens only when the DetectNumbers registry entry is False; otherwise
            ' the number is returned unchanged.
            If Portal.CurrentInstance.RegistryEntryBoolean(Registry.Presentation.Telephony.DetectNumbers) = False Then

                Dim CountryCode As String = Portal.CurrentInstance.RegistryEntry(Registry.Presentation.Telephony.CountryCode)
                Dim TelephonePrefix As String = Portal.CurrentInstance.RegistryEntry(Registry.Presentation.Telephony.TelephonePrefix)

                ' The registry country code and prefix are passed to TextConverter to build the
                ' dialable form.
                Number = TextConverter.PhoneNumberToCallableNumber(Number, CountryCode, TelephonePrefix)
            End If
            Return Number
        End Function


        Public Shared Sub AssignCallHandler(ByVal consumer As ITelephoneHandlerConsumer)
            Dim handler = TryCast(Application.CurrentInstance.TelephoneHandler, TelephoneHandler)
            If handler Is Nothing Then
                ' Callers rely on the application having a TelephoneHandler; without one this
                ' throws instead of returning a dummy handler.
                Throw New InvalidOperationException("Telephone handler should have been initialized by the Framework.")
            Else
                Dim callHandler As IPhoneCallHandler = handler.CreateCallHandler()
                consumer.AssignCallHandler(callHandler)
            End If
        End Sub


        ''' <summary>
        ''' Supplies the list shown by TapiSettingsExtender. It contains voice-capable line names,
        ''' sorted, and is empty when no TapiManager exists.
        ''' </summary>
        Public Function GetAddresses() As IReadOnlyList(Of String)
            Dim theAddresses As New List(Of String)
            If MyTAPI IsNot Nothing Then
                For Each aLine As TapiLine In MyTAPI.Lines
                    ' Uses the same voice test as OpenTapiLine, so every listed name passes that
                    ' check when a line is opened.
                    If aLine.Capabilities.SupportsVoiceCalls Then
                        theAddresses.Add(aLine.Name)
                    End If
                Next
                ts.TraceEvent(TraceEventType.Verbose, 1, "Found {0} lines that support voice calls.", theAddresses.Count)
            Else
                ts.TraceEvent(TraceEventType.Information, 1, "The list of TAPI lines cannot be retrieved. TAPI provider is not initialized.")
            End If
            theAddresses.Sort()
            Return theAddresses

        End Function

        Private Function CreateCallHandler() As IPhoneCallHandler
            Dim myCallHandler As IPhoneCallHandler = Nothing

            ' Each call gets a new handler. The TAPI handler is bound to the line opened at
            ' registration.
            If m_Provider = PhoneProvider.Tapi Then
                myCallHandler = New TapiPhoneHandler(myLine)
            ElseIf m_Provider = PhoneProvider.CallTo Then
                myCallHandler = New WindowsProtocollPhoneHandler()
            Else
                ' For None, a DummyPhoneHandler stands in, so callers always receive a non-null
                ' handler.
                myCallHandler = New DummyPhoneHandler()
            End If
            Return myCallHandler
        End Function

#End Region

#Region "TAPI Line Events"

        Private Sub MyLine_NewCall(ByVal sender As Object, ByVal e As JulMar.Atapi.NewCallEventArgs) Handles myLine.NewCall
            ts.Verbose0(String.Format("An incoming call triggered an event. State: {0}, Origin: {1}", e.Call.CallState, e.Call.CallOrigin))
            ' Only calls that are Offering or Accepted raise a popup; other states of a new call
            ' are only traced.
            If e.Call.CallState = JulMar.Atapi.CallState.Offering OrElse e.Call.CallState = JulMar.Atapi.CallState.Accepted Then
                ' Internal-origin calls pass only when the ReceiveInternalPhoneCalls registry
                ' value is set. Calls without the Internal origin bit always pass.
                If (e.Call.CallOrigin And CallOrigins.Internal) = 0 OrElse Nortavex.Business.Constants.Activities.Registry.ReceiveInternalPhoneCalls.Value Then
                    callEventsRepository.AddEvent(New PhoneCallEvent(PhoneCallEventType.Received, e.Call.Id, e.Call.CallerId, e.Call.CalledId))
                    ' Recording the event happens here, while building and showing the popup is
                    ' passed to m_App.Invoke.
                    m_App.Invoke(Sub() CallNotificationHandler(e.Call), Nothing)
                End If
            End If
        End Sub

        Private Sub MyLine_CallStateChanged(ByVal sender As Object, ByVal e As JulMar.Atapi.CallStateEventArgs) Handles myLine.CallStateChanged
            ts.Verbose0(String.Format("Call state change triggered an event. State: {0}, Origin: {1}", e.Call.CallState, e.Call.CallOrigin))

            If e.CallState = CallState.Connected Then
                m_App.Invoke(Sub()
                                 ' A new PopupNotificationData with the same call Id compares
                                 ' equal to the one shown, so Close finds that call's popup
                                 ' without holding a reference to it.
                                 alert.Close(New PopupNotificationData(e.Call, Nothing))
                                 callEventsRepository.AddEvent(New PhoneCallEvent(PhoneCallEventType.Taken, e.Call.Id, e.Call.CallerId, e.Call.CalledId))
                             End Sub, Nothing)
            ElseIf e.CallState = CallState.Disconnected Then
                m_App.Invoke(Sub()
                                 ' A Disconnected event is recorded only when Close hands back a
                                 ' PopupNotificationData. The stored data is used for the event.
                                 Dim aNotif As PopupNotificationData = TryCast(alert.Close(New PopupNotificationData(e.Call, Nothing)), PopupNotificationData)
                                 If aNotif IsNot Nothing Then
                                     callEventsRepository.AddEvent(New PhoneCallEvent(PhoneCallEventType.Disconnected, aNotif.IncomingCall.Id, aNotif.IncomingCall.CallerId, aNotif.IncomingCall.CalledId))
                                 End If
                             End Sub, Nothing)
            End If
        End Sub

#End Region

#Region "Popup management for call notification"



        ''' <summary>
        ''' This class is meant to encapsulate a call object and other infos when the popup has been created
        ''' It should override GetHashCode and Equals.
        ''' This class is not meant to be used else where. The address information of type
        ''' string is there to simplify debbuging session.
        ''' </summary>
        ''' <remarks></remarks>
        Private Class PopupNotificationData
            ''' <summary>
            ''' Equality and hash code depend only on this call's Id.
            ''' </summary>
            Public ReadOnly IncomingCall As TapiCall
            Public ReadOnly CallerInfo As ResolveCallerInfo
            Public ReadOnly callingNumber As String
            Public ReadOnly calledNumber As String

            Public Sub New(ByVal aCall As TapiCall, ByVal callerInfo As ResolveCallerInfo)
                Me.IncomingCall = aCall
                Me.CallerInfo = callerInfo
                ' Caller and called numbers are copied when the popup is created. AlertPressed
                ' records and displays these values.
                Me.callingNumber = aCall.CallerId
                Me.calledNumber = aCall.CalledId
            End Sub

            Public Overloads Overrides Function Equals(ByVal obj As Object) As Boolean
                Dim notif As PopupNotificationData = TryCast(obj, PopupNotificationData)
                If notif Is Nothing Then
                    Return False
                ElseIf notif.IncomingCall Is Nothing OrElse Me.IncomingCall Is Nothing Then
                    Return False
                Else
                    Return notif.IncomingCall.Id = Me.IncomingCall.Id
                End If
            End Function

            Public Overloads Overrides Function GetHashCode() As Integer
                If Me.IncomingCall Is Nothing Then
                    ' Returns 0 when there is no call. This is consistent with Equals, which never
                    ' matches such data.
                    Return 0
                Else
                    Return IncomingCall.Id.GetHashCode()
                End If
            End Function

        End Class

        Private Function CreatePhoneCallObject(ByVal data As PopupNotificationData) As TelephoneCall
            Dim phoneCall As TelephoneCall = CType(m_App.CreateItem(Nortavex.Business.Constants.Activities.Objects.TelephoneCall.Guid, False), TelephoneCall)
            Dim callerInfo As ResolveCallerInfo = data.CallerInfo
            If callerInfo IsNot Nothing Then
                Try
                    ' Property change processing is suppressed while the caller links are set. The
                    ' Finally block restores it even if a property lookup throws.
                    phoneCall.SuppressPropertyChanged = True
                    ' Sets exactly one link per caller type. An account contact also sets the
                    ' contact's account; any other type leaves the activity unlinked.
                    If callerInfo.CallerInfoType = ResolveCallerInfo.InfoType.Account Then
                        phoneCall.Properties.Item("Activity_Account_ID").Value = callerInfo.ItemId
                    ElseIf callerInfo.CallerInfoType = ResolveCallerInfo.InfoType.AccountContact Then
                        phoneCall.Properties.Item("Activity_AccountContact_ID").Value = callerInfo.ItemId
                        phoneCall.Properties.Item("Activity_Account_ID").Value = callerInfo.ContactAccountId
                    ElseIf callerInfo.CallerInfoType = ResolveCallerInfo.InfoType.Personel Then
                        phoneCall.Properties.Item("Activity_Personnel_ID").Value = callerInfo.ItemId
                    ElseIf callerInfo.CallerInfoType = ResolveCallerInfo.InfoType.PersonelContact Then
                        phoneCall.Properties.Item("Activity_PersonnelContact_ID").Value = callerInfo.ItemId
                    End If
                Finally
                    phoneCall.SuppressPropertyChanged = False
                End Try
                ' Validation rules are refreshed only when caller links may have been set.
                phoneCall.UpdateUserValidationRulesSQL()
            End If
            Return phoneCall
        End Function

        Private Sub AlertPressed(ByVal notificationData As Object)
            Try
                ' The callback receives the NotificationData set in CallNotificationHandler, so
                ' this cast expects a PopupNotificationData.
                Dim notif As PopupNotificationData = CType(notificationData, PopupNotificationData)
                Dim call_ As TapiCall = notif.IncomingCall
                ' The call is recorded as Taken as soon as the popup is clicked, before any answer
                ' attempt.
                callEventsRepository.AddEvent(New PhoneCallEvent(PhoneCallEventType.Taken, call_.Id, notif.callingNumber, notif.calledNumber))
                Dim incCall = CreatePhoneCallObject(notif)
                ' The handler is bound to this specific call, not to the line as in
                ' CreateCallHandler.
                Dim myCallHandler = New TapiPhoneHandler(call_)
                CType(incCall, ITelephoneHandlerConsumer).AssignCallHandler(myCallHandler)

                Dim aMessage As New Nortavex.LocalizableMessage("TelephoneHandler.CallAcceptedFromNumber", "Accepted call from [{callingNumber}] on [{date:g}]")
                aMessage.SetString("callingNumber", notif.callingNumber)
                aMessage.SetDateTime("date", Date.Now)

                incCall.Properties.Item("Activity_Subject").Value = LocalizableMessageTranslator.Translate(aMessage)
                incCall.Properties.Item("Activity_From").Value = notif.callingNumber
                incCall.Properties.Item("Activity_To").Value = notif.calledNumber

                ' The activity is marked incoming and shown before answering, so the user sees it
                ' even if answering fails.
                incCall.SetIncoming()
                incCall.Show()

                ' If the call can no longer be answered, for example after it was taken elsewhere,
                ' the handler only raises a state change so the activity reflects the current
                ' state.
                If call_.Features.CanAnswer Then
                    ts.Verbose0("Answering the call....")
                    myCallHandler.Answer()
                Else
                    ts.Information0(String.Format("The has either already been accepted or cannot be answered. features: {0}", call_.Features))
                    myCallHandler.RaiseStateChangeEvent()
                End If
            Catch ex As Exception
                ts.Error1(ex, "Failed to handle a pop up click on the call notification")
            End Try
        End Sub

        Private Sub TimeOutExpired(ByVal notificationData As Object)
            Dim notif As PopupNotificationData = CType(notificationData, PopupNotificationData)
            ' An expired popup counts as a missed call. The call object is disposed afterwards, so
            ' it must not be used after this callback.
            callEventsRepository.AddEvent(New PhoneCallEvent(PhoneCallEventType.Missed, notif.IncomingCall.Id, notif.IncomingCall.CallerId, notif.IncomingCall.CalledId))
            notif.IncomingCall.Dispose()
        End Sub

        Private Sub CallNotificationHandler(ByVal callObject As TapiCall)
            Try
                Dim notifiedCall = callObject
                ts.TraceEvent(TraceEventType.Verbose, 1, "An incoming notification is being handled. State: {0}, Origin: {1}", notifiedCall.CallState, notifiedCall.CallOrigin)

                Dim PopupTimeoutInSeconds = Nortavex.Business.Constants.Activities.Registry.PhoneCallPopupTimeoutInSeconds.Value
                ' A registry value of 0 means the default. For example, 0 becomes 20 seconds,
                ' which is 20000 ms for Delay.
                If PopupTimeoutInSeconds = 0 Then
                    PopupTimeoutInSeconds = DefaultPopupTimeoutInSeconds
                End If

                Dim contactNumber As String = String.Empty
                Dim callingCompany As String = String.Empty

                ' The internal flag is an equality test here, while MyLine_NewCall tests the
                ' Internal bit with And.
                Dim callerInfo As ResolveCallerInfo = ResolveCallerInfo.ResolveNumberToAccount(notifiedCall.CallerId, notifiedCall.CallOrigin = CallOrigins.Internal)

                ' A caller counts as resolved only with a non-zero item id. The account name is
                ' looked up only when the contact has a non-zero account id.
                If callerInfo IsNot Nothing AndAlso callerInfo.ItemId <> 0 Then
                    contactNumber = Portal.Cache.GetItemTextMedium(callerInfo.ItemId)
                    If callerInfo.ContactAccountId <> 0 Then
                        callingCompany = Portal.Cache.GetItemTextMedium(callerInfo.ContactAccountId)
                    End If
                End If

                If String.IsNullOrEmpty(contactNumber) Then
                    ' When no name was resolved, the popup shows the raw caller id instead.
                    contactNumber = notifiedCall.CallerId
                End If

                'add the infos here to simplify debuging session: the text displayed in the popup is this one, not just the number or the item id.
                Dim alertInfo As New PhoneCallAlertInfo()
                alertInfo.NotificationData = New PopupNotificationData(notifiedCall, callerInfo)

                alertInfo.CallingNumber = notifiedCall.CallerId
                alertInfo.ContactName = contactNumber 'the name of the contact or the number if the name has not been resolved
                alertInfo.AddressName = callingCompany 'the name of the account 
                alertInfo.Delay = PopupTimeoutInSeconds * 1000
                ' The cached image is cloned, so the popup gets its own bitmap.
                alertInfo.Image = DirectCast(Portal.Images.GetImage("phone", New Size(32, 32)).Clone(), Bitmap)

                'configure the popup
                alertInfo.AlertPressed = AddressOf AlertPressed
                ' Both callbacks run with the PopupNotificationData above, which AlertPressed and
                ' TimeOutExpired cast back.
                alertInfo.TimeOutExpired = AddressOf TimeOutExpired
                'as a courtesy, make the Document bring the popup in focus after being used in the client
                alertInfo.Context = Nortavex.ContainerFactory.GetItem(Of IInteractiveContext)(Nothing)

                alertInfo.SoundFileName = Portal.PortalPath & "RingIn.wav"

                ' The alert is shared by all instances, and PopupNotificationData equality ties
                ' each popup to one call Id.
                alert.Show(alertInfo)

            Catch ex As Exception
                ' Errors are only traced, so a failed popup gives the user no message.
                ts.Error1(ex, "Failed to open a pop up on a call notification")
            End Try
        End Sub

#End Region

#Region "IDisposable Support"
        Private disposedValue As Boolean = False ' To detect redundant calls

        ' IDisposable
        Protected Overridable Sub Dispose(ByVal disposing As Boolean)
            If Not Me.disposedValue Then
                If disposing Then
                    ' The teardown depends on the same Interactive check as the constructor, so
                    ' non-interactive instances have nothing to shut down.
                    If m_App.Interactive Then
                        UnregisterTapi()
                    End If
                End If
            End If
            Me.disposedValue = True
        End Sub

        ' This code added by Visual Basic to correctly implement the disposable pattern.
        Public Sub Dispose() Implements IDisposable.Dispose
            ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
            Dispose(True)
            ' No finalizer is declared here, so suppressing finalization only matters if a derived
            ' class adds one.
            GC.SuppressFinalize(Me)
        End Sub
#End Region

        ''' <summary>
        ''' None is 3, not 0, so a field of this type has no valid default and must be set
        ''' explicitly, as m_Provider is.
        ''' </summary>
        Private Enum PhoneProvider
            CallTo = 1
            Tapi = 2
            None = 3
        End Enum
    End Class
End Namespace
