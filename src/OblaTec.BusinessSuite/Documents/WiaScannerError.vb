' Gives names to the error codes a WIA scanning call can report.
Namespace Documents
Public Enum WiaScannerError
    LibraryNotInstalled = &H80040154
    OutputFileExists = &H80070050
    ScannerNotAvailable = &H80210015
    OperationCancelled = &H80210064
    ScannerIsOffline = &H80210005
End Enum
End Namespace
