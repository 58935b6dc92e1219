' Extends DBImport with an empty, overridable AfterImportData hook that implements IDBImportData.
Namespace Database
    Public Class DBImport2
        Inherits DBImport
        Implements IDBImportData

        Public Overridable Sub AfterImportData(ByVal version As String, ByVal portal As Portal) Implements IDBImportData.AfterImportData

        End Sub
    End Class
End Namespace
