Namespace BusinessObjects

    Partial Public Class FileManager

        ''' <summary>
        ''' The kind of an uploaded file (the "UploadFileType" list of the assembly items; stored
        ''' by number).
        ''' </summary>
        Public Enum UploadFileTypes As Integer
            CommonFile = 0
            ImportScriptDll = 1
            ClientDll = 2
            ServerDll = 3
            CustomDll = 4
            ServiceDll = 5
            InteractiveClientDll = 6
            ''' <summary>An assembly the client loads after an import (the client DLL).</summary>
            Assembly = ClientDll
        End Enum

    End Class

End Namespace
