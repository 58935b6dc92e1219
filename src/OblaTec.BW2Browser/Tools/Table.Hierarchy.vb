Namespace Tools
    Partial Public Class Table

        ''' <summary>
        ''' True (the default) when the hierarchy columns of the table use the standard names; a
        ''' table with its own hierarchy settings sets it to False and names its columns below.
        ''' </summary>
        Public Property Dynamic As Boolean = True

        ''' <summary>
        ''' Whether the table brings its own local order column.
        ''' </summary>
        Public Property HasLocalOrderColumn As Boolean = False

        ''' <summary>
        ''' The column that holds the level of a row in the hierarchy.
        ''' </summary>
        Public Property LevelColumn As String = "BW2Level"

        ''' <summary>
        ''' The column that holds the computed order of a row in the hierarchy.
        ''' </summary>
        Public Property ComputedOrderColumn As String = "BW2Order"

    End Class
End Namespace
