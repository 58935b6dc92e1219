Imports OblaTec.BusinessSuite.Documents

''' <summary>
''' Checking a document in raises its version at the chosen position and resets the positions
''' after it (DocumentBase.IncrementVersion).
''' </summary>
Public Class DocumentVersionTests

    <Fact>
    Public Sub CheckInRaisesTheChosenPositionAndResetsTheLowerOnes()
        Assert.Equal("1.3.0.0", DocumentBase.IncrementVersion("1.2.3.4", 2))
        Assert.Equal("1.2.3.5", DocumentBase.IncrementVersion("1.2.3.4"))
    End Sub

    <Fact>
    Public Sub ShortOrEmptyVersionsArePaddedToFourPositions()
        Assert.Equal("0.0.0.1", DocumentBase.IncrementVersion(""))
        Assert.Equal("2.1.0.0", DocumentBase.IncrementVersion("2", 2))
    End Sub

    <Fact>
    Public Sub PositionBeyondTheLastIsTakenAsTheLast()
        Assert.Equal("1.0.0.1", DocumentBase.IncrementVersion("1.0.0.0", 7))
    End Sub
End Class
