''' <summary>
''' Carries the outcome of a named run to event handlers. The total, failed and skipped counts are
''' fixed when it is constructed, and SuccessCount is worked out as total minus failed minus
''' skipped: for example, 10 − 2 − 1 gives 7. The parameterless constructor leaves every count at
''' zero.
''' </summary>
Public Class CompletedEventArgs
    Inherits EventArgs

#Region " Properties "

    Public ReadOnly Name As String

    Public ReadOnly TotalCount As Integer

    Public ReadOnly SkippedCount, FailedCount As Integer

    Public ReadOnly Property SuccessCount As Integer
        Get
            Return TotalCount - FailedCount - SkippedCount
        End Get
    End Property


#End Region


#Region " Constructors "

    Public Sub New()

    End Sub

    Public Sub New(name As String, totalCount As Integer)
        Me.Name = name
        Me.TotalCount = totalCount
    End Sub

    Public Sub New(name As String, totalCount As Integer, failedCount As Integer, skippedCount As Integer)
        Me.New(name, totalCount)

        Me.FailedCount = failedCount
        Me.SkippedCount = skippedCount
    End Sub

#End Region

End Class
