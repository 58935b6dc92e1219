Namespace Database
    ''' <summary>
    ''' Import hooks. Check, BeforeMerge, AfterMerge and Complete each receive the script, the
    ''' version string and the portal.
    ''' </summary>
    Public Interface IDBImport
        ReadOnly Property Name() As String

        ''' <summary>
        ''' Überprüft bei jedem Import von Datenbank-Objekten, ob vorhandenes oder neues Objeckt anpassungen erfordert.
        ''' Dabei kann eine Anpassung gemacht werden. Der importierte Datenbankeintrag wird nie importiert.
        ''' </summary>
        Sub Check(dbs As DBScript, version As String, ByVal portal As Portal)

        ''' <summary>
        ''' Wird nach dem Importvorgang aufgerufen bevor die Mergevorgänge ausgeführt werden.
        ''' Es können jafür sorgen, dass ein Merge nicht weiter geführt oder sogar abgebrochen werden kann.
        ''' </summary>
        Sub BeforeMerge(dbs As DBScript, ByVal version As String, ByVal portal As Portal)

        ''' <summary>
        ''' Wird nach dem Importvorgang aufgerufen nachdem die Mergevorgänge ausgeführt wurden.
        ''' Es können jafür sorgen, dass ein Merge nicht weiter geführt oder sogar abgebrochen werden kann.
        ''' </summary>
        Sub AfterMerge(dbs As DBScript, version As String, ByVal portal As Portal)

        ''' <summary>
        ''' Wird nach dem Importvorgang aufgerufen nachdem die Mergevorgänge ausgeführt wurden.
        ''' Es können jafür sorgen, dass ein Merge nicht weiter geführt oder sogar abgebrochen werden kann.
        ''' </summary>
        Sub Complete(dbs As DBScript, version As String, ByVal portal As Portal)


        ''' <summary>
        ''' BeforeRestart receives no DBScript, only the version and the portal.
        ''' </summary>
        Sub BeforeRestart(version As String, ByVal portal As Portal)


    End Interface

    ''' <summary>
    ''' This is a separate interface, so an IDBImport implementation gets AfterImportData only if it
    ''' implements this interface too.
    ''' </summary>
    Public Interface IDBImportData
        ''' <summary>
        ''' Wird nach dem Importvorgang aufgerufen nachdem die Mergevorgänge ausgeführt wurden.
        ''' Es können jafür sorgen, dass ein Merge nicht weiter geführt oder sogar abgebrochen werden kann.
        ''' </summary>
        Sub AfterImportData(version As String, ByVal portal As Portal)

    End Interface

End Namespace
