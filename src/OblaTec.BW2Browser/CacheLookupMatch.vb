''' <summary>
''' Class used to return a cache lookup result, including a flag (IsExactMatch) telling whether the match is exact.
''' </summary>
Public Class CacheLookupMatch
    Public ReadOnly ID As Long
    Public ReadOnly Format As String
    Public ReadOnly IsExactMatch As Boolean
    ''' <summary>
    ''' The ReadOnly fields are assigned only here, so a match never changes after construction.
    ''' </summary>
    Public Sub New(id As Long, format As String, exact As Boolean)
        Me.ID = id
        Me.Format = format
        Me.IsExactMatch = exact
    End Sub
End Class
