Namespace Forms
    ''' <summary>
    ''' How a form host divides its area into boxes (FormHost.Style): one box, two boxes split by
    ''' the horizontal or the vertical splitter, three boxes, four boxes, or a chain of containers
    ''' with the history navigator.
    ''' </summary>
    Public Enum FormHostStyle As Integer
        None = 0
        SingleBox = 1
        HorizontalDualBox = 2
        VerticalDualBox = 3
        LeftSingleRightDual = 4
        LeftDualRightSingle = 5
        TopSingleBottomDual = 6
        TopDualBottomSingle = 7
        Quad = 8
        Chain = 9
    End Enum
End Namespace
