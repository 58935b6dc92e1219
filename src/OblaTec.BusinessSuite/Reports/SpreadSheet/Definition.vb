' Declares the spreadsheet report definition, adding nothing of its own to DefinitionBase.
Namespace Reports.SpreadSheet
    Public Class Definition
        Inherits DefinitionBase

    End Class
End Namespace
