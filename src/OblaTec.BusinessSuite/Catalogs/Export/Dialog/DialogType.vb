' Identifies the catalog export dialog's target medium: print, web or CD.
Namespace Catalogs.Export.Dialog
Public Enum DialogType
    Print
    Web
    CD
End Enum
End Namespace
