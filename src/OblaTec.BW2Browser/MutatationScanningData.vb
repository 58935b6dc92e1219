''' <summary>
''' What a scan of the change tracking found: mutation rows to delete, business objects whose
''' mutations are missing (without and with cached properties), and items of deleted business
''' objects.
''' </summary>
Public Class MutatationScanningData
    Public Property TotalDeleteMutationCount As Integer
    Public Property MutationBoidCount As Integer
    Public Property MutationBoidsCacheRelevantCount As Integer
    Public Property DeletedItemsCount As Integer
End Class
