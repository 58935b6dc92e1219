' Telephone-call activity that ties a business item to a live call: it gathers callable numbers
' from the linked personnel, contacts and account, dials through a call handler, and records start
' time and duration when the call ends. The handler arrives through AssignCallHandler, which also
' starts a half-second timer. On each tick the timer compares the handler's state with the last
' one it saw and, on a change, RefreshButtonsState relabels and enables the green and red buttons.
' Clicks are dispatched by caption key, so the caption set during a refresh decides which handler
' method a click calls. Shared menu hooks list an item's numbers as dial actions and start
' outgoing calls from them.
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Forms
Imports OblaTec.BW2Browser.Infos
Imports OblaTec.BW2Browser.Tools
Imports OblaTec.BusinessSuite.Helpers
Imports Nortavex.Business.CRM.Activity
Imports Nortavex.Shared
Imports Nortavex.Shared.ShTagSym
Imports Nortavex.Shared.VerbMessages

Namespace Activities
    Public Class TelephoneCall : Inherits ActivityBase : Implements ITelephoneHandlerConsumer, IReminderActivityItem
        ''' <summary>
        ''' Best-ranked number seen while phone numbers are collected; replaced with a fresh
        ''' instance whenever a linked party changes, so numbers from previous parties cannot win.
        ''' </summary>
        Private suggestedDefaultNumber As New DefaultNumber()

        ''' <summary>
        ''' Assigned only in AssignCallHandler; WithEvents binds the StateChanged handler below.
        ''' </summary>
        Private WithEvents callHandler As IPhoneCallHandler
        ''' <summary>
        ''' Set by the first refresh that sees Connected and cleared once the duration is written on
        ''' Idle or Disconnected; no value means no call is being timed.
        ''' </summary>
        Private m_CallStartTime As DateTime?

        ''' <summary>
        ''' Created on the first handler assignment, polls the handler every 500 ms, and is stopped
        ''' and disposed in OnClose.
        ''' </summary>
        Private WithEvents m_RefreshCallButtonsTimer As System.Windows.Forms.Timer
        ''' <summary>
        ''' Last state the timer acted on, so buttons are refreshed only on transitions.
        ''' </summary>
        Private m_CallHandlerLastState As CallState = CallState.Idle

        Private m_IsIncomingCall As Boolean

        Public ReadOnly Property IsIncomingCall As Boolean
            Get
                Return Me.m_IsIncomingCall
            End Get
        End Property

        ''' <summary>
        ''' An incoming-call icon also keeps the dial button disabled and locks the number input.
        ''' Without a host, the item is marked unchanged before it is shown, so the icon change is
        ''' not left as a pending edit.
        ''' </summary>
        Public Sub SetIncoming()
            Me.m_IsIncomingCall = True

            Me.Properties("Activity_Icon_Dimension_ID").Value = Nortavex.Business.Constants.Activities.Dimensions.PhoneCallIconIncoming.Id
            If Me.Host Is Nothing Then
                Me.MarkAsUnchanged()
                Me.Show()
            End If
        End Sub

        'Properties stringlist for usage in statusbar (languagesdependent table of call states)
        Private Shared ReadOnly CallStateDisplayNames() As String = New String() {
                    "CALL_STATE.CS_CONNECTED",
                    "CALL_STATE.CS_DISCONNECTED",
                    "CALL_STATE.CS_HOLD",
                    "CALL_STATE.CS_IDLE",
                    "CALL_STATE.CS_INPROGRESS",
                    "CALL_STATE.CS_OFFERING",
                    "CALL_STATE.CS_QUEUED"
                    }

        ''' <summary>
        ''' Adds a runtime string property holding the translated call state for the status bar; the
        ''' number list is loaded only for active statuses.
        ''' </summary>
        Protected Overrides Sub OnCreate()
            MyBase.OnCreate()
            Me.Properties.Add("BusinessWideWeb_PhoneCall_Required_CallStateDisplayName",
                              BusinessProperty.BusinessPropertyDataTypeEnum.tString, True, PropertyInfo.ContentType.ctNormal, 0)

            If Me.IsStatusActive Then
                Me.RefreshNumberList()
            End If
        End Sub
        ''' <summary>
        ''' A connected call is hung up before its handler is disposed, and the timer is stopped and
        ''' released so no tick runs after close.
        ''' </summary>
        Protected Overrides Sub OnClose(ByRef cancel As Boolean)
            MyBase.OnClose(cancel)
            If Me.callHandler IsNot Nothing Then
                If Me.callHandler.State = CallState.Connected Then
                    Me.callHandler.Disconnect()
                End If
                Me.callHandler.Dispose()
            End If

            If Me.m_RefreshCallButtonsTimer IsNot Nothing Then
                Me.m_RefreshCallButtonsTimer.Enabled = False
                Me.m_RefreshCallButtonsTimer.Dispose()
                Me.m_RefreshCallButtonsTimer = Nothing
            End If
        End Sub

        Protected Overrides Sub OnPropertyChanged(sender As BusinessProperty, ByVal OldValue As Object)
            MyBase.OnPropertyChanged(sender, OldValue)
            Try
                Select Case sender.Name
                    ' Any change of linked party rebuilds the list and the default choice; the
                    ' tracker is reset first because AssignNumber only accepts a better rank than
                    ' the one it holds.
                    Case "Activity_AccountContact_ID", "Activity_Account_ID", "Activity_Personnel_ID", "Activity_PersonnelContact_ID"
                        Me.suggestedDefaultNumber = New DefaultNumber()
                        Me.RefreshNumberList()

                        ' List selection is touched only on the WinForms UI thread; the value
                        ' below is set either way.
                        If Portal.Application.OnWinFormsUIThread Then
                            If Not String.IsNullOrEmpty(Me.suggestedDefaultNumber.Number) Then
                                ' List keys are the raw numbers, so the matching entry is found by
                                ' an exact, case-sensitive comparison.
                                For i As Integer = 0 To Me.Properties("Activity_To").ListItems.Count - 1
                                    If String.Compare(CType(Me.Properties("Activity_To").ListItems.Item(i).Key, String), Me.suggestedDefaultNumber.Number) = 0 Then
                                        Me.Properties("Activity_To").ListItems.Item(i).Selected() = True
                                        Exit For
                                    End If
                                Next
                            End If
                        End If
                        ' When no linked party has a ranked number, Number is Nothing and this
                        ' clears Activity_To.
                        Me.Properties("Activity_To").Value = Me.suggestedDefaultNumber.Number
                End Select
            Catch ex As Exception
                Portal.Trace.Log(ex, Me)
            End Try
        End Sub

        ''' <summary>
        ''' Both buttons start disabled, and each state enables only what it allows: Offering
        ''' enables Answer and Reject, Hold enables only Unhold, and Queued shows Answer and Reject
        ''' but leaves both disabled.
        ''' </summary>
        Private Sub RefreshButtonsState()
            Try
                If Me.Host Is Nothing Then Exit Sub

                Dim btnGreen As OblaTec.BW2Browser.Controls.Button = DirectCast(Me.Host.Control("ButtonGreen"), OblaTec.BW2Browser.Controls.Button)
                Dim btnRed As OblaTec.BW2Browser.Controls.Button = DirectCast(Me.Host.Control("ButtonRed"), OblaTec.BW2Browser.Controls.Button)

                ' Layouts lacking either button get no state display at all.
                If btnRed Is Nothing OrElse btnGreen Is Nothing Then Exit Sub

                btnRed.Enabled = False
                btnGreen.Enabled = False

                ' With no handler yet, only an outgoing call in an active status may dial.
                If Me.callHandler Is Nothing Then
                    btnRed.CaptionKey = "CallDisconnect"
                    btnGreen.CaptionKey = "CallConnect"
                    If Not Me.m_IsIncomingCall Then
                        If Me.IsStatusActive AndAlso Not Me.Properties("Activity_Icon_Dimension_ID").ValueAsInt64 = Nortavex.Business.Constants.Activities.Dimensions.PhoneCallIconIncoming.Id Then btnGreen.Enabled = True
                    End If

                Else
                    Select Case Me.callHandler.State
                        Case CallState.InProgress
                            btnGreen.CaptionKey = "CallHold"
                            btnRed.CaptionKey = "CallDisconnect"
                            btnRed.Enabled = True
                        Case CallState.Connected
                            btnGreen.CaptionKey = "CallHold"
                            btnGreen.Enabled = True
                            btnRed.CaptionKey = "CallDisconnect"
                            btnRed.Enabled = True

                            ' The first Connected refresh stamps the start; later refreshes keep
                            ' it.
                            If Not Me.m_CallStartTime.HasValue Then
                                Me.m_CallStartTime = Date.Now()
                            End If

                        Case CallState.Idle, CallState.Disconnected
                            btnGreen.CaptionKey = "CallConnect"
                            btnRed.CaptionKey = "CallDisconnect"
                            If Not Me.m_IsIncomingCall Then
                                If Me.IsStatusActive AndAlso Not Me.Properties("Activity_Icon_Dimension_ID").ValueAsInt64 = Nortavex.Business.Constants.Activities.Dimensions.PhoneCallIconIncoming.Id Then btnGreen.Enabled = True
                            End If

                            ' Worked example: 100 seconds after the start, TotalMinutes is 1.67,
                            ' truncated to 1 plus 1 = 2 minutes, so every started minute counts
                            ' and the minimum is 1. Errors writing start or duration are
                            ' swallowed, and the start is cleared regardless, so the call is not
                            ' recorded twice.
                            If Me.m_CallStartTime.HasValue Then
                                Dim d As Date = Date.Now()

                                Try
                                    Me.Properties("Activity_DateStart").Value = Me.m_CallStartTime.Value

                                    Me.SetDuration(New TimeSpan(0, CInt(Fix(d.Subtract(Me.m_CallStartTime.Value).TotalMinutes) + 1), 0))
                                Catch

                                End Try

                                Me.m_CallStartTime = Nothing
                            End If

                        Case CallState.Offering
                            btnGreen.CaptionKey = "CallAnswer"
                            btnGreen.Enabled = True
                            btnRed.CaptionKey = "CallReject"
                            btnRed.Enabled = True
                        Case CallState.Hold
                            btnGreen.CaptionKey = "CallUnhold"
                            btnGreen.Enabled = True
                            btnRed.CaptionKey = "CallDisconnect"
                        Case CallState.Queued
                            btnGreen.CaptionKey = "CallAnswer"
                            btnRed.CaptionKey = "CallReject"
                    End Select
                    ' The array is indexed by the enum's integer value, so its entries must follow
                    ' CallState's numeric order.
                    Me.Properties("BusinessWideWeb_PhoneCall_Required_CallStateDisplayName").Value = Me.GetCaptionByKey((CallStateDisplayNames((CInt(Me.callHandler.State)))))
                End If
            Catch ex As Exception
                Portal.Trace.Log(ex, Me)
            End Try
        End Sub

        ''' <summary>
        ''' The number input is locked for incoming calls and inactive statuses; focus goes to it
        ''' when no number is set, and the buttons are then brought in line with the current state.
        ''' </summary>
        Protected Overrides Sub OnLayout()
            MyBase.OnLayout()

            If (Me.Properties("Activity_Icon_Dimension_ID").ValueAsInt64 = Nortavex.Business.Constants.Activities.Dimensions.PhoneCallIconIncoming.Id) Then
                Me.Host.Control("InputDestinationNumber").Enabled = False
            ElseIf Not Me.IsStatusActive Then
                Me.Host.Control("InputDestinationNumber").Enabled = False
            End If

            If Me.Properties("Activity_To").IsEmpty Then Me.Host.Control("InputDestinationNumber").SetFocus()

            Me.RefreshButtonsState()

        End Sub

        Protected Overrides Sub OnControlEvent(sender As Control, e As ControlEventArg)
            MyBase.OnControlEvent(sender, e)
            Try
                If e.Name = "Click" Then
                    Dim btn As OblaTec.BW2Browser.Controls.Button = TryCast(sender, OblaTec.BW2Browser.Controls.Button)
                    If btn IsNot Nothing Then
                        ' The caption key set by RefreshButtonsState picks the action, so one
                        ' button does different things as the call state moves. Only CallConnect
                        ' can create a handler; every other key uses the existing one, and any
                        ' exception is logged below.
                        Select Case btn.CaptionKey
                            Case "CallAnswer"
                                Me.callHandler.Answer()
                            Case "CallReject"
                                Me.callHandler.Reject()
                            Case "CallHold"
                                Me.callHandler.Hold()
                            Case "CallUnhold"
                                Me.callHandler.UnHold()
                            Case "CallDisconnect"
                                Me.callHandler.Disconnect()
                            Case "CallConnect"
                                Me.DoCall()
                        End Select

                        ' Updates the status text at once instead of waiting for the next timer
                        ' tick.
                        If Me.callHandler IsNot Nothing Then
                            Me.Properties("BusinessWideWeb_PhoneCall_Required_CallStateDisplayName").Value = Me.GetCaptionByKey((CallStateDisplayNames((CInt(Me.callHandler.State)))))
                        End If
                    End If
                End If
            Catch ex As Exception
                Portal.Trace.Log(ex, Me)
            End Try
        End Sub

        ''' <summary>
        ''' The state is recorded only after the refresh, so each transition (for example Offering
        ''' to Connected) triggers exactly one refresh.
        ''' </summary>
        Private Sub m_timer_Tick(sender As Object, e As EventArgs) Handles m_RefreshCallButtonsTimer.Tick
            If (Me.callHandler IsNot Nothing) AndAlso (Me.callHandler.State <> Me.m_CallHandlerLastState) Then
                Me.RefreshButtonsState()
                Me.m_CallHandlerLastState = Me.callHandler.State
            End If
        End Sub
        ''' <summary>
        ''' An empty number raises a message and stops. A handler that is neither Idle nor
        ''' Disconnected means a call is under way, and nothing happens. A finished handler is
        ''' disposed before a new one is requested.
        ''' </summary>
        Public Sub DoCall() Implements ITelephoneHandlerConsumer.DoCall
            Dim toNumber As String = CStr(Me.Properties("Activity_To").Value)
            If toNumber = "" Then
                Me.MsgBox("CallNumerNotSpecified", "Prime", MessageBoxStyle.Exclamation, MessageBoxButtonStyle.OKOnly, Nothing, "")
                Exit Sub
            End If
            If Me.callHandler IsNot Nothing Then
                If (Me.callHandler.State <> CallState.Idle) And (Me.callHandler.State <> CallState.Disconnected) Then
                    Exit Sub
                End If
                Me.callHandler.Dispose()
                Me.callHandler = Nothing
            End If

            ' AssignCallHandler is the only place callHandler is set, so the Connect below depends
            ' on this call having set it.
            TelephoneHandler.AssignCallHandler(Me)
            toNumber = TelephoneHandler.PhoneNumberToCallableNumber(toNumber)

            Me.callHandler.Connect(toNumber)

        End Sub

        ''' <summary>
        ''' Button state follows the handler through the polling timer, not through this event.
        ''' </summary>
        Private Sub CallHandler_StateChanged(sender As Object, e As EventArgs) Handles callHandler.StateChanged

        End Sub

        ''' <summary>
        ''' Stores the handler and starts the 500 ms polling timer on first use; later assignments
        ''' keep the running timer.
        ''' </summary>
        Public Sub AssignCallHandler(callHanlder As IPhoneCallHandler) Implements ITelephoneHandlerConsumer.AssignCallHandler
            Me.callHandler = callHanlder
            If Me.m_RefreshCallButtonsTimer Is Nothing Then
                Me.m_RefreshCallButtonsTimer = New System.Windows.Forms.Timer()
                Me.m_RefreshCallButtonsTimer.Interval = 500
                Me.m_RefreshCallButtonsTimer.Enabled = True
            End If

        End Sub

        Protected Overrides Sub SetDefaultSecurity()
            Me.SetDefaultSecurity(Nortavex.Business.Constants.Activities.Registry.DefaultTelephoneCallSecurity,
                                  Nortavex.Business.Constants.Common.Dimensions.SecurityManager.Id)
        End Sub

        ''' <summary>
        ''' Builds a PhoneNumbers submenu with one dial action per number of the item, keyed
        ''' "Phone:" plus the number and captioned like the list entry. The item is opened only to
        ''' gather numbers and is closed in Finally. With no item or no numbers, the intermediate
        ''' node is removed.
        ''' </summary>
        Public Shared Sub OnAddActionsMenu(sharedactions As SharedActions, ItemID As Long, boi As BusinessObjectInfo)
            Dim PhoneNumbersMenuItem As MenuItem = sharedactions.MenuItem.FindMenuItem("PhoneNumbers")
            If PhoneNumbersMenuItem IsNot Nothing Then
                Dim PhoneCall As TelephoneCall

                If Not ItemID = 0 Then
                    PhoneCall = DirectCast(boi.Portal.OpenItem(ItemID, BusinessItem.OpenStyle.Normal, Nothing), TelephoneCall)
                    Try
                        Dim Phones As ListItems = PhoneCall.GetPhoneNumberList()
                        If Phones IsNot Nothing Then
                            If Phones.Count > 0 Then
                                For i As Integer = 0 To Phones.Count - 1
                                    Dim phone As ListItem = Phones.Item(i)
                                    sharedactions.AddSharedActionToMenu(PhoneNumbersMenuItem,
                                                                        "Phone:" & CStr(phone.Key), "", "phonedial", "", Nothing,
                                                                        ActionInfo.ActionShowInToolbar.No, ActionInfo.ControlActionAvailability.All).CurrentCaption = phone.CurrentCaption
                                Next
                                ' Leaving here skips removal of the node, while Finally still
                                ' closes the item.
                                Exit Sub
                            End If
                        End If
                    Finally
                        PhoneCall.Close()
                    End Try
                End If

                PhoneNumbersMenuItem.RemoveIntermediateNode()
            End If
        End Sub

        Public Shared Sub OnSharedActionInvoke(ItemID As Long, boi As BusinessObjectInfo, ActionMenuItem As SharedActions.ActionMenuItem)
            ' Keys without the Phone: prefix go to the base class; otherwise the rest of the key
            ' is the number, so Phone:12345 dials 12345.
            If Not ActionMenuItem.Key.StartsWith("Phone:") Then
                ReflectionInfo.InvokeBaseClass()
            Else
                Dim Number As String = ActionMenuItem.Key.Substring("Phone:".Length)
                boi.Portal.Application.TelephoneHandler.CreateOutgoingCall(Number)
            End If
        End Sub

        ''' <summary>
        ''' Exceptions are logged; a Nothing returned by GetPhoneNumberList is assigned as it is.
        ''' </summary>
        Protected Overridable Sub RefreshNumberList()
            Try
                Me.Properties("Activity_To").ListItems = Me.GetPhoneNumberList()
            Catch ex As Exception
                Portal.Trace.Log(ex, Me)
            End Try
        End Sub
        ''' <summary>
        ''' Numbers are gathered from personnel, account contact, account and personnel contact in
        ''' that order, then sorted. The result is Nothing when sub-requests are suppressed or any
        ''' step throws. A number found again is removed and re-added, so the later party's caption
        ''' wins.
        ''' </summary>
        Public Overridable Function GetPhoneNumberList() As ListItems
            Try
                If Not SuppressSubRequests Then
                    Dim Phones As New ListItems(False)

                    Me.AddPhoneNumbers(CLng(Properties("Activity_Personnel_ID").Value), Phones)
                    Me.AddPhoneNumbers(CLng(Properties("Activity_AccountContact_ID").Value), Phones)
                    Me.AddPhoneNumbers(CLng(Properties("Activity_Account_ID").Value), Phones)
                    Me.AddPhoneNumbers(CLng(Properties("Activity_PersonnelContact_ID").Value), Phones)

                    Phones.Sort()
                    Return Phones
                End If
            Catch
            End Try
            Return Nothing
        End Function

        ''' <summary>
        ''' ID 0 means no linked party. Each non-empty phone property of the opened item is added,
        ''' keyed by its number, with the property's caption and the number as text, and is offered
        ''' to the default-number ranking. A failure on one number is ignored, so the rest still
        ''' load.
        ''' </summary>
        Protected Overridable Sub AddPhoneNumbers(ID As Long, l As ListItems)
            If Not ID = 0 Then
                Dim bi As BusinessItem = OpenItem(ID, BusinessItem.OpenStyle.Normal, Nothing)
                Try
                    Dim names() As String = bi.Properties.GetNames()
                    For i As Int32 = 0 To names.Length - 1
                        If bi.Properties(names(i)).IsPhoneNumber AndAlso
                            CStr(bi.Properties(names(i)).Value) <> "" Then
                            Try
                                If l.KeyExists(CStr(bi.Properties(names(i)).Value)) Then
                                    l.Remove(CStr(bi.Properties(names(i)).Value))
                                End If
                                l.Add(CStr(bi.Properties(names(i)).Value), GetCaptionByKey(names(i)) & ": " & CStr(bi.Properties(names(i)).Value), bi.BusinessObject.PictureKey)
                                Me.suggestedDefaultNumber.AssignNumber(names(i), CStr(bi.Properties(names(i)).Value))
                            Catch
                            End Try
                        End If
                    Next
                Finally
                    bi.Close()
                End Try
            End If
        End Sub

        Public Overrides Function IsStatusActive() As Boolean
            ' Active only when the status dimension's GUID is one of four fixed values; any other
            ' status counts as inactive.
            Select Case Portal.GetItemGUIDbyID(CLng(Me.Properties("Activity_Status_Dimension_ID").Value))
                Case _
                    "37afb647-6329-4c8e-8964-fe32b33ce3d8",
                    "524f297d-c4cc-40f4-89b2-b4cfaa97e7fa",
                    "073f219b-7606-4e79-96b0-f05bb1d6146e",
                    "211c6e02-afa6-4da1-b487-3ac7e0081726"
                    Return True
                Case Else
                    Return False
            End Select
        End Function

        Public Overrides Function GetStatusCompletedGUID() As String
            Return "baeb2190-4cbb-493d-a1cc-d7d8103864a7"
        End Function
        <CallableAction(CallableActionMode.OpenForWrite)>
        Public Overloads Sub Complete() Implements IReminderActivityItem.Complete
            Me.MarkComplete()
        End Sub

        ''' <summary>
        ''' The explicit interface members below pass straight through to the base reminder logic.
        ''' </summary>
        Private Sub IReminderActivityItem_SetReminder(dateTime As DateTime?) Implements IReminderActivityItem.SetReminder
            MyBase.SetReminder(dateTime)
        End Sub

        Private Sub IReminderActivityItem_SetReminderBeforeStart(minutes As Integer) Implements IReminderActivityItem.SetReminderBeforeStart
            MyBase.SetReminderBeforeStart(minutes)
        End Sub

        Private Sub IReminderActivityItem_DismissReminder() Implements IReminderActivityItem.DismissReminder
            MyBase.DismissReminder()
        End Sub
        Private Sub IReminderActivityItem_Snooze(minutes As Integer) Implements IReminderActivityItem.Snooze
            MyBase.Snooze(minutes)
        End Sub

        ''' <summary>
        ''' Keeps the best-ranked number seen so far, with rank taken from DefaultNumberPriority's
        ''' order.
        ''' </summary>
        Private Class DefaultNumber
            Public Number As String = Nothing
            Public Priority As DefaultNumberPriority = DefaultNumberPriority.None

            Public Sub AssignNumber(ByVal propertyName As String, ByVal aNumber As String)
                If String.IsNullOrEmpty(aNumber) = False Then
                    Dim p As DefaultNumberPriority = DefaultNumberPriority.None
                    Select Case propertyName
                        Case "AccountContact_Phone1"
                            p = DefaultNumberPriority.AccountContact_Phone1
                        Case "AccountContact_Mobile1"
                            p = DefaultNumberPriority.AccountContact_Mobile1
                        Case "Account_Phone1"
                            p = DefaultNumberPriority.Account_Phone1
                        Case "PersonnelContact_Phone1"
                            p = DefaultNumberPriority.PersonnelContact_Phone1
                        Case "PersonnelContact_Mobile1"
                            p = DefaultNumberPriority.PersonnelContact_Mobile1
                        Case "Personnel_Phone1"
                            p = DefaultNumberPriority.Personnel_Phone1
                        Case "Personnel_Mobile1"
                            p = DefaultNumberPriority.Personnel_Mobile1
                    End Select

                    ' The lower value wins, and the strict comparison keeps the first number among
                    ' equals. Account_Phone1 (2) followed by AccountContact_Mobile1 (1) switches
                    ' to the mobile, while a later Account_Phone1 does not. Unlisted properties
                    ' stay None and never replace anything.
                    If p < Me.Priority Then
                        Me.Number = aNumber
                        Me.Priority = p
                    End If

                End If
            End Sub
        End Class

        ''' <summary>
        ''' Values run from 0 to 7 in declaration order, with None last so that it ranks below every
        ''' named number.
        ''' </summary>
        Private Enum DefaultNumberPriority
            AccountContact_Phone1 = 0
            AccountContact_Mobile1 = 1
            Account_Phone1 = 2
            PersonnelContact_Phone1
            PersonnelContact_Mobile1
            Personnel_Phone1
            Personnel_Mobile1
            None
        End Enum
    End Class
End Namespace
