' Declares the HTML report definition, adding nothing of its own to DefinitionBase.
Namespace Reports.HTML
    Public Class Definition
        Inherits DefinitionBase

    End Class
End Namespace
