Imports OblaTec.BW2Browser.Forms

Public Class FormFindsTests

    ''' <summary>
    ''' A handler of a splitter state change reads the position and state the event was raised
    ''' with.
    ''' </summary>
    <Fact>
    Public Sub ASplitterStateChangeGivesItsPositionAndState()
        Dim e As New SplitterStateChanging(True, 120, SplitterState.Minimized)
        Assert.Equal(Of Object)(120, e.Position)
        Assert.Equal(Of Object)(SplitterState.Minimized, e.State)
    End Sub

End Class
