Namespace Controls

    ''' <summary>
    ''' What forms read from a grid control without depending on TreeGrid itself.
    ''' </summary>
    Public Interface ICtrlTreeGrid
        ReadOnly Property InnerTable As Tools.Table
    End Interface

    Partial Public Class TreeGrid
        Implements ICtrlTreeGrid

        Private ReadOnly Property ICtrlTreeGrid_InnerTable As Tools.Table Implements ICtrlTreeGrid.InnerTable
            Get
                Return InnerTable
            End Get
        End Property
    End Class

End Namespace
