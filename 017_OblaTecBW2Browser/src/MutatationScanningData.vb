''' <summary>
''' Plain count holder with no logic; every count starts at 0.
''' </summary>
Public Class MutatationScanningData
    Public Property TotalDeleteMutationCount As Integer
    Public Property MutationBoidCount As Integer
    Public Property MutationBoidsCacheRelevantCount As Integer
    Public Property DeletedItemsCount As Integer
End Class
