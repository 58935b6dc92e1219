' Subclasses ChildActionInfo without adding members, so instances differ only by type.
Namespace Infos
    Public Class SeparatorActionItem
        Inherits ChildActionInfo

    End Class
End Namespace
