Namespace Forms

    Partial Public Class Control

        ''' <summary>
        ''' One snap position ("glue line") derived from a layout hint: where it lies (X), the
        ''' position it was measured from (RelativeX), whether it is absolute, how close a moved
        ''' control must come to snap (Radius), the text and nesting level drawn for it, and which
        ''' of two lines at the same place wins (Priority).
        ''' </summary>
        Public Class GlueInfo
            Public X As Integer
            Public RelativeX As Integer
            Public Abs As Boolean
            Public Radius As Integer
            Public Tag As String
            Public DisplayText As String
            Public Level As Integer
            Public PaintOffset As Integer
            Public Priority As Integer
        End Class

    End Class

End Namespace
