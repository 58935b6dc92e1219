' Defines call states and a disposable call handler that exposes its current State, raises
' StateChanged and offers call control. ITelephoneHandlerConsumer receives such a handler through
' AssignCallHandler and places calls with DoCall.
Namespace Activities
    Public Enum CallState
        Connected
        Disconnected
        Hold
        Idle
        InProgress
        Offering
        Queued
    End Enum

    Public Interface IPhoneCallHandler
        Inherits IDisposable

        Event StateChanged(ByVal sender As Object, ByVal e As EventArgs)

        ReadOnly Property State As CallState

        Sub Connect(ByVal number As String)
        Sub Answer()
        Sub Disconnect()
        Sub Reject()
        Sub Hold()
        Sub UnHold()
    End Interface

    Public Interface ITelephoneHandlerConsumer
        Sub AssignCallHandler(ByVal callHanlder As IPhoneCallHandler)
        Sub DoCall()
    End Interface
End Namespace
