Namespace Controls.Toolbars

    ''' <summary>
    ''' A toolbar builder an application registers to replace the built-in one.
    ''' </summary>
    Public Interface ICustomToolbarBuilder
        Inherits IToolbarBuilder
    End Interface

End Namespace
