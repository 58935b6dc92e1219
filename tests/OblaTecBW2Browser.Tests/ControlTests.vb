Public Class ControlTests

    ''' <summary>
    ''' A DeActivate handler that fails once does not keep the control from being left again: the
    ''' next leave raises DeActivate again.
    ''' </summary>
    <Fact>
    Public Sub ALeaveAfterAFailingDeActivateHandlerIsStillRaised()
        Dim item = FormWithControl.Show("DatePicker")
        Try
            Dim control = item.Host.Control("Control1")
            Dim raised As Integer
            Dim failing As Forms.Control.DeActivateEventHandler = Sub(sender As Forms.Control, nextActive As Forms.Control) Throw New InvalidOperationException()
            AddHandler control.DeActivate, failing
            Assert.Throws(Of InvalidOperationException)(Sub() control.DoLeave(Nothing))
            RemoveHandler control.DeActivate, failing
            AddHandler control.DeActivate, Sub(sender As Forms.Control, nextActive As Forms.Control) raised += 1
            control.DoLeave(Nothing)
            Assert.Equal(1, raised)
        Finally
            item.Close()
        End Try
    End Sub
End Class
