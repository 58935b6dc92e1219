Imports JulMar.Atapi
Imports Nortavex.Business.Constants.Common
Imports System.Threading
Imports System.Diagnostics
Imports OblaTec.BW2Browser

Namespace Activities
    ''' <summary>
    ''' Represents phone with TAPI call handler
    ''' </summary>
    Public Class TapiPhoneHandler
        Implements IPhoneCallHandler

        ''' <summary>
        ''' Same source name as in ResolveCallerInfo, so one trace switch controls both.
        ''' </summary>
        Private Shared ts As TraceSource = New TraceSource("Client.Tapi")

        Private myCall As ITapiCall
        Private myLine As ITapiLine
        Private ReadOnly callLock As New Object()

        Public Sub New(ByVal aLine As ITapiLine)
            Me.myLine = aLine
            ' Subscribed to the whole line. Dispose must remove this handler, or the line keeps
            ' referencing this instance.
            AddHandler myLine.CallStateChanged, AddressOf OnCallStateChange
        End Sub

        Public Sub New(ByVal aCall As ITapiCall)
            ' Takes the call's own line, so state changes for this call are received.
            Me.New(aCall.Line)
            myCall = aCall
        End Sub

        Private Sub OnCallStateChange(ByVal sender As Object, ByVal e As CallStateEventArgs)
            ' The line reports every call on it, and only changes of this handler's call are
            ' forwarded. Nothing is forwarded before a call exists.
            If e.Call.Equals(myCall) Then
                RaiseEvent StateChanged(Me, EventArgs.Empty)
            End If
        End Sub

        Public Sub RaiseStateChangeEvent()
            RaiseEvent StateChanged(Me, EventArgs.Empty)
        End Sub

        Public Sub Answer() Implements IPhoneCallHandler.Answer
            SyncLock callLock
            If Not myCall Is Nothing Then
                If myCall.Features.CanAnswer Then
                    ' Runs asynchronously. Failures appear only in the trace from AnswerDelegate
                    ' and are never thrown to the caller.
                    myCall.BeginAnswer(AddressOf AnswerDelegate, Nothing)
                Else
                    ts.TraceEvent(TraceEventType.Warning, 1, "Call cannot be answered. It is in the state: {0}", myCall.CallState)
                End If
            Else
                ts.TraceEvent(TraceEventType.Warning, 1, "TAPI Call object should exist in order to be answered")
            End If
            End SyncLock
        End Sub

        Private Sub AnswerDelegate(ByVal ar As IAsyncResult)
            Try
                ' The call object must be checked but it can be disposed while it it still not finished
                If Not myCall Is Nothing Then
                    myCall.EndAnswer(ar)
                End If
            Catch ex As Exception
                ts.TraceEvent(TraceEventType.[Error], 1, "Failed to answer a call: {0}", ex)
            End Try
        End Sub

        Public Sub Connect(ByVal number As String) Implements IPhoneCallHandler.Connect
            If Not myCall Is Nothing Then
                ' One call per handler: a previous call must be dropped or rejected, and its
                ' callback completed, before a new Connect.
                Throw New InvalidOperationException("Call object should not exist in order to be initiated.")
            End If
            myCall = myLine.MakeCall(number)
            ' A failed MakeCall is only traced. myCall stays Nothing, so Connect can be tried
            ' again.
            If myCall Is Nothing Then
                ts.TraceEvent(TraceEventType.Warning, 1, "Failed to create a call on line [{0}]. Call object is null", myLine.Name)
                TelephoneHandler.TraceCurrentLineState()
            End If
        End Sub

        Public Sub Disconnect() Implements IPhoneCallHandler.Disconnect
            If Not myCall Is Nothing Then
                If myCall.Features.CanDrop Then
                    myCall.BeginDrop(AddressOf DisconnectDelegate, Nothing)
                Else
                    ts.TraceEvent(TraceEventType.Warning, 1, "Call cannot be dropped. It is in the state: {0}", myCall.CallState)
                End If
            Else
                ts.TraceEvent(TraceEventType.Warning, 1, "TAPI Call object should exist in order to be diconnected")
            End If
        End Sub

        Private Sub DisconnectDelegate(ByVal ar As IAsyncResult)
            Try
                SyncLock callLock
                If Not myCall Is Nothing Then
                    ' Once the call is completelly disconnected the call object should be released and disposed as no longer need to exist
                    myCall.EndDrop(ar)
                    ' Disposed and cleared only after EndDrop succeeds. If EndDrop throws, the
                    ' call stays set and Connect keeps throwing.
                    myCall.Dispose()
                    myCall = Nothing
                End If
                End SyncLock
            Catch ex As Exception
                ts.TraceEvent(TraceEventType.[Error], 1, "Failed to disconnect a call: {0}", ex)
            End Try
        End Sub

        Public Sub Hold() Implements IPhoneCallHandler.Hold
            SyncLock callLock
            If Not myCall Is Nothing Then
                If myCall.Features.CanHold Then
                    myCall.BeginHold(AddressOf HoldDelegate, Nothing)
                Else
                    ts.TraceEvent(TraceEventType.Warning, 1, "Call cannot be hold. It is in the state: {0}", myCall.CallState)
                End If
            Else
                ts.TraceEvent(TraceEventType.Warning, 1, "TAPI Call object should exist in order to be put on hold")
            End If
            End SyncLock
        End Sub

        Private Sub HoldDelegate(ByVal ar As IAsyncResult)
            Try
                ' The call object must be checked but it can be disposed while it it still not finished
                If Not myCall Is Nothing Then
                    myCall.EndHold(ar)
                End If
            Catch ex As Exception
                ts.TraceEvent(TraceEventType.[Error], 1, "Failed to hold a call: {0}", ex)
            End Try
        End Sub

        Public Sub UnHold() Implements IPhoneCallHandler.UnHold
            SyncLock callLock
            If Not myCall Is Nothing Then
                If myCall.Features.CanUnhold Then
                    myCall.BeginUnhold(AddressOf UnHoldDelegate, Nothing)
                Else
                    ts.TraceEvent(TraceEventType.Warning, 1, "Call cannot be unhold. It is in the state: {0}", myCall.CallState)
                End If
            Else
                ts.TraceEvent(TraceEventType.Warning, 1, "TAPI Call object should exist in order to be unhold")
            End If
            End SyncLock
        End Sub

        Private Sub UnHoldDelegate(ByVal ar As IAsyncResult)
            Try
                ' The call object must be checked but it can be disposed while it it still not finished
                If Not myCall Is Nothing Then
                    myCall.EndUnhold(ar)
                End If
            Catch ex As Exception
                ts.TraceEvent(TraceEventType.[Error], 1, "Failed to unhold a call: {0}", ex)
            End Try
        End Sub

        Public Sub Reject() Implements IPhoneCallHandler.Reject
            If Not myCall Is Nothing Then
                If myCall.Features.CanDrop Then
                    ' Same drop as Disconnect. Only the callback and the trace text differ.
                    myCall.BeginDrop(AddressOf RejectDelegate, Nothing)
                Else
                    ts.TraceEvent(TraceEventType.Warning, 1, "Call cannot be dropped. It is in the state: {0}", myCall.CallState)
                End If
            Else
                ts.TraceEvent(TraceEventType.Warning, 1, "TAPI Call object should exist in order to be rejected")
            End If
        End Sub

        Private Sub RejectDelegate(ByVal ar As IAsyncResult)
            Try
                SyncLock callLock
                If Not myCall Is Nothing Then
                    ' When the incomming call rejecetd the CALL object should be disposed as it not longer needed
                    ' Call object not necessary exist even after call is closed because there is thread in back end
                    ' waiting for another incoming call to reuse the CALL object.
                    ' Is rare unexpected error appears after reject and repeated by second delayed call. 
                    ' Both callbacks working on the same Call object and creating confusion. 
                    ' Because of thread and Call object life is unclear but we should be ready for reJeect delayed call.
                    ' After Dispose(); call EndDrop(); is harmless second time and will return "no call state data error"
                    myCall.EndDrop(ar)
                    myCall.Dispose()
                    myCall = Nothing
                End If
                End SyncLock
            Catch ex As Exception
                ts.TraceEvent(TraceEventType.[Error], 1, "Failed to reject a call: {0}", ex)
            End Try
        End Sub

        Public ReadOnly Property State() As CallState Implements IPhoneCallHandler.State
            Get
                ' Idle when there is no call or its state is not listed below.
                Dim result = CallState.Idle
                SyncLock callLock
                If Not myCall Is Nothing Then
                    Select Case myCall.CallState
                        Case JulMar.Atapi.CallState.Accepted, JulMar.Atapi.CallState.Connected, JulMar.Atapi.CallState.Conferenced
                            result = CallState.Connected

                        ' Unknown is treated as still in progress rather than idle.
                        Case JulMar.Atapi.CallState.Dialing, JulMar.Atapi.CallState.Ringback, JulMar.Atapi.CallState.Busy, JulMar.Atapi.CallState.Proceeding, JulMar.Atapi.CallState.Unknown
                            result = CallState.InProgress

                        Case JulMar.Atapi.CallState.Disconnected
                            result = CallState.Disconnected

                        Case JulMar.Atapi.CallState.Offering
                            result = CallState.Offering

                        ' Hold pending a conference or transfer is reported as plain Hold.
                        Case JulMar.Atapi.CallState.OnHold, JulMar.Atapi.CallState.OnHoldPendingConference, JulMar.Atapi.CallState.OnHoldPendingTransfer
                            result = CallState.Hold

                    End Select
                End If
                End SyncLock
                Return result
            End Get
        End Property

#Region "IDisposable Support"
        Private disposedValue As Boolean = False        ' To detect redundant calls

        ' IDisposable
        Protected Overridable Sub Dispose(disposing As Boolean)
            If Not Me.disposedValue Then
                If disposing Then
                    ' Must match the AddHandler in the constructor. VB removes a handler added
                    ' with AddressOf to the same method of the same instance.
                    RemoveHandler myLine.CallStateChanged, AddressOf OnCallStateChange
                    If Not myCall Is Nothing Then
                        ' Errors from disposing the call are swallowed, and myCall itself is not
                        ' cleared here.
                        Try
                            myCall.Dispose()
                        Catch
                        End Try
                    End If
                End If
            End If
            ' Set even when disposing is False, so a later Dispose skips the cleanup.
            Me.disposedValue = True
        End Sub

        ' This code added by Visual Basic to correctly implement the disposable pattern.
        Public Sub Dispose() Implements IDisposable.Dispose
            ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub
#End Region

        Public Event StateChanged As IPhoneCallHandler.StateChangedEventHandler Implements IPhoneCallHandler.StateChanged
    End Class

    ''' <summary>
    ''' Phone handler doing nothing especially as compare to dummy which is rising exceptions for every call.
    ''' </summary>
    ''' <remarks>This handler is resposible for defauly Callto used to call the number with Skype, MS messeger support etc.</remarks>
    Public Class WindowsProtocollPhoneHandler
        Implements IPhoneCallHandler

        ''' <summary>
        ''' Only Connect works here. Every other operation throws NotImplementedException, and
        ''' StateChanged is never raised.
        ''' </summary>
        Public Sub Answer() Implements IPhoneCallHandler.Answer
            Throw New NotImplementedException("Call-to provider does not support this operation.")
        End Sub

        Public Sub Connect(ByVal Number As String) Implements IPhoneCallHandler.Connect
            ' The prefix comes from a custom field of the call-to dimension, and an empty value
            ' falls back to callto:. Example: prefix tel: and number 12345 start tel:12345.
            Dim CallTo As String = BW2Browser.Portal.CurrentInstance.Cache.GetItemText(Nortavex.Business.Constants.Common.Dimensions.TelephoneHandlerCallTo.Id, "[{Dimension_CustomVarchar01}]")
            ' The number is appended unchanged, and the shell opens whatever handler is registered
            ' for the prefix.
            If String.IsNullOrEmpty(CallTo) Then
                ' Set default to Windows Call to:
                CallTo = "callto:"
            End If
            ' Winodws phone dialer is able to use TEL: tag for calls
            Process.Start(CallTo & Number)
        End Sub

        Public Sub Disconnect() Implements IPhoneCallHandler.Disconnect
            Throw New NotImplementedException("Call-to provider does not support this operation.")
        End Sub

        Public Sub Hold() Implements IPhoneCallHandler.Hold
            Throw New NotImplementedException("Call-to provider does not support this operation.")
        End Sub

        Public Sub UnHold() Implements IPhoneCallHandler.UnHold
            Throw New NotImplementedException("Call-to provider does not support this operation.")
        End Sub

        Public Sub Reject() Implements IPhoneCallHandler.Reject
            Throw New NotImplementedException("Call-to provider does not support this operation.")
        End Sub

        Public ReadOnly Property State() As CallState Implements IPhoneCallHandler.State
            Get
                ' Always Idle, because this handler never tracks a call.
                Return CallState.Idle
            End Get
        End Property

        Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        End Sub

        ' This code added by Visual Basic to correctly implement the disposable pattern.
        Public Sub Dispose() Implements IDisposable.Dispose
            ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub

        Public Event StateChanged As IPhoneCallHandler.StateChangedEventHandler Implements IPhoneCallHandler.StateChanged
    End Class

    ''' <summary>
    ''' Dummy phone handler class designed to make impossible phone calls. Every operation raises an exception.
    ''' </summary>
    Public Class DummyPhoneHandler
        Implements IPhoneCallHandler

        Public Sub Answer() Implements IPhoneCallHandler.Answer
            ' Every operation throws a plain Exception with the same message.
            Throw New Exception("No phone call provider is defined on the system. It is not possible to make calls from within the application.")
        End Sub

        Public Sub Connect(ByVal Number As String) Implements IPhoneCallHandler.Connect
            Throw New Exception("No phone call provider is defined on the system. It is not possible to make calls from within the application.")
        End Sub

        Public Sub Disconnect() Implements IPhoneCallHandler.Disconnect
            Throw New Exception("No phone call provider is defined on the system. It is not possible to make calls from within the application.")
        End Sub

        Public Sub Hold() Implements IPhoneCallHandler.Hold
            Throw New Exception("No phone call provider is defined on the system. It is not possible to make calls from within the application.")
        End Sub

        Public Sub UnHold() Implements IPhoneCallHandler.UnHold
            Throw New Exception("No phone call provider is defined on the system. It is not possible to make calls from within the application.")
        End Sub

        Public Sub Reject() Implements IPhoneCallHandler.Reject
            Throw New Exception("No phone call provider is defined on the system. It is not possible to make calls from within the application.")
        End Sub

        Public ReadOnly Property State() As CallState Implements IPhoneCallHandler.State
            Get
                ' Reports Disconnected, unlike the Idle of the call-to handler.
                Return CallState.Disconnected
            End Get
        End Property

        Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        End Sub

        ' This code added by Visual Basic to correctly implement the disposable pattern.
        Public Sub Dispose() Implements IDisposable.Dispose
            ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub

        Public Event StateChanged As IPhoneCallHandler.StateChangedEventHandler Implements IPhoneCallHandler.StateChanged
    End Class

    ''' <summary>
    ''' Result of matching a caller number to one stored record: its type, its item ID and, for an
    ''' account contact, the owning account ID.
    ''' </summary>
    Public Class ResolveCallerInfo

        Private Shared ts As TraceSource = New TraceSource("Client.Tapi")

        Public CallerInfoType As InfoType

        Public ContactAccountId As Long

        Public ItemId As Long

        ''' <summary>
        ''' Returns Nothing when the number reduces to fewer than 2 searchable characters, when no
        ''' row scores above 0, or on any error.
        ''' </summary>
        Public Shared Function ResolveNumberToAccount(ByVal Number As String, isInternalCall As Boolean) As ResolveCallerInfo
            Dim SearchString As String = TextConverter.PhoneNumberToSearchableString(Number)

            If String.IsNullOrEmpty(SearchString) Then
                Return Nothing
            ElseIf SearchString.Length < 2 Then
                Return Nothing
            End If

            Dim Result As ResolveCallerInfo = Nothing

            Dim CP = Portal.CurrentInstance
            Try

                ts.TraceEvent(TraceEventType.Verbose, 1, "IncomingCall: looking for {0} -> ", Number)

                ' Only the 20 shortest stored numbers that contain the search string are scored,
                ' because of the ordering by length.
                Dim Query As String = "SELECT TOP 20 Item_ID, Item_BOID, PhoneNumber_SearchString"
                Query &= ", COALESCE(Account_Active, AccountContact_Active, 1) AS Item_Active"
                Query &= ", AccountContact_Account_ID, COALESCE(PersonnelContact_Personnel_ID, " & CP.User.ID & ") AS Item_User_ID "
                Query &= " FROM tbw2PhoneNumbers"
                Query &= " JOIN tbw2Items ON Item_ID = PhoneNumber_Item_ID"
                Query &= " LEFT JOIN terpAccounts ON Account_ID=Item_ID"
                Query &= " LEFT JOIN terpAccountsContacts ON AccountContact_ID=Item_ID"
                Query &= " LEFT JOIN terpPersonnelsContacts ON PersonnelContact_ID=Item_ID"
                Query &= " WHERE PhoneNumber_SearchString LIKE '%" & TextConverter.EscapeSqlLIKE(SearchString, False, False, False) & "%'"
                Query &= " ORDER BY LEN(PhoneNumber_SearchString) ASC"
                Dim Connections As Tools.Table = CP.GetTableNoCacheUpdate(Query)

                Dim BestRecordIndex As Int32 = -1
                Dim BestRecordWeight As Int32 = 0
                Dim BestRecordIsAccount As InfoType = InfoType.Personel

                If Connections.RowCount > 0 Then

                    Dim IndexRow As Integer
                    Dim PhoneNumber As String
                    Dim ItemActive As Boolean

                    For IndexRow = 0 To Connections.RowCount - 1

                        ' Rows that are not personnel contacts get the current user's ID from the
                        ' query, so they pass this filter. Personnel contacts of other users are
                        ' skipped.
                        If CType(Connections.GetValue(IndexRow, "Item_User_ID"), Int64) = CP.User.ID Then

                            ' Calculate the weight of the information
                            Dim Weight As Int32 = 0
                            PhoneNumber = CType(Connections.GetValue(IndexRow, "PhoneNumber_SearchString"), String)
                            ItemActive = CType(Connections.GetValue(IndexRow, "Item_Active"), Boolean)

                            ' The weight is built from the position of the search string in the stored number,
                            ' the difference of length between both, the active status and the type of the item.

                            Dim IndexPosition As Int32 = PhoneNumber.IndexOf(SearchString)

                            If IndexPosition < 0 Then

                                ' A row without the string ends the whole lookup: the outer Catch
                                ' logs it and Nothing is returned.
                                Throw New InvalidOperationException(String.Format("Phone number search pattern [{0}] in not found in [{1}]", SearchString, PhoneNumber))

                            End If
                            ' 256 >> 9 is already 0, so a match starting at position 9 or later
                            ' scores nothing and the row is skipped. The cap only bounds the shift
                            ' count.
                            If IndexPosition > 16 Then

                                IndexPosition = 16

                            End If

                            ' The nearer the search string is to the start of the stored number, the higher the weight (max 256)
                            Weight = &H100 >> IndexPosition

                            ' Second degree of match: the difference of length between the stored number and the search string
                            Dim LengthDifference As Int32 = PhoneNumber.Length - SearchString.Length

                            If LengthDifference < 0 Then LengthDifference = -LengthDifference

                            If LengthDifference > 16 Then

                                LengthDifference = 16

                            End If

                            ' Halved so that a difference of 0 or 1 keeps the full weight.
                            ' Example: 12345 found at position 2 in 0012345 gives 256 >> 2 = 64,
                            ' difference 2 shifts by 1 to 32, inactive halves to 16, account group
                            ' adds 2, total 18.
                            LengthDifference >>= 1

                            ' Do not use it when we assume exact match
                            If LengthDifference > 0 Then

                                Weight >>= LengthDifference

                            End If

                            ' Decrement when is not active
                            If Weight > 0 Then

                                ' Inactive rows lose half. A row whose weight is already 0 never
                                ' gets a type bonus.
                                If Not ItemActive Then

                                    Weight >>= 1

                                End If

                                Dim RecordIsAccount As InfoType = InfoType.Personel
                                Dim ItemInfo As Infos.BusinessObjectInfo = CP.ConfigurationInfo.BusinessObjectInfos(CType(Connections.GetValue(IndexRow, "Item_BOID"), Long))

                                ' Type bonuses: account group +2, account contact +4, the next
                                ' group +4 or +64 on internal calls, personnel contact +1.
                                If ItemInfo.IsInGroup("995837f1-b13f-4010-aef1-85d6b56b8797") Then

                                    Weight += &H2
                                    RecordIsAccount = InfoType.Account

                                ElseIf ItemInfo.IsInGroup("d21c2edb-6e2e-4e0a-a58a-9ef5ab80b4ab") Then

                                    Weight += &H4
                                    RecordIsAccount = InfoType.AccountContact

                                ElseIf ItemInfo.IsInGroup("bf18e7d7-ffc0-4899-bb91-76b7411fdb6e") Then

                                    ' This group keeps the type Personel. On internal calls its
                                    ' +64 outweighs most differences in match quality.
                                    If isInternalCall Then
                                        Weight += &H40
                                    Else
                                        Weight += &H4
                                    End If

                                ElseIf ItemInfo.IsInGroup("7316f2e8-b2ae-41df-a657-053080a3f79d") Then

                                    Weight += &H1
                                    RecordIsAccount = InfoType.PersonelContact

                                End If

                                ' Strictly greater, so among equal weights the first row wins,
                                ' which is the shortest stored number.
                                If Weight > BestRecordWeight Then

                                    BestRecordIndex = IndexRow
                                    BestRecordIsAccount = RecordIsAccount
                                    BestRecordWeight = Weight

                                End If

                            End If


                        End If

                    Next

                    If BestRecordIndex >= 0 Then

                        Result = New ResolveCallerInfo()
                        Result.CallerInfoType = BestRecordIsAccount
                        Result.ItemId = CType(Connections.GetValue(BestRecordIndex, "Item_ID"), Int64)

                        If Result.CallerInfoType = InfoType.AccountContact Then

                            ' Filled only for account contacts. ContactAccountId stays 0 for every
                            ' other type.
                            Result.ContactAccountId = CType(Connections.GetValue(BestRecordIndex, "AccountContact_Account_ID"), Int64)

                        End If

                    End If

                End If

            Catch ex As Exception
                ' Errors are traced as warnings and never thrown, so the caller sees Nothing.
                ts.TraceEvent(TraceEventType.Warning, 1, "Failed to resolver caller: {0}", ex)
            End Try


            Return Result

        End Function

        Enum InfoType

            Account = 3
            AccountContact = 2
            Personel = 1
            PersonelContact = 4

        End Enum

    End Class

End Namespace
