' Declares the Excel report definition, adding nothing of its own to DefinitionBase.
Namespace Reports.Excel
    Public Class Definition
        Inherits DefinitionBase

    End Class
End Namespace
