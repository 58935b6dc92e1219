Namespace PublicObjects
    ''' <summary>
    ''' Two directions: SyncToCYRIVO pushes to CYRIVO and SyncFromCYRIVO pulls from it.
    ''' </summary>
    Public Interface IDataPump
        Sub SyncToCYRIVO()
        Sub SyncFromCYRIVO()
    End Interface
End Namespace
