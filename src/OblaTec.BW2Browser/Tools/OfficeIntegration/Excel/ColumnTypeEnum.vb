Namespace Tools.OfficeIntegration.Excel

    ''' <summary>
    ''' How Excel reads a column of an imported text file (the xlColumnDataType numbers).
    ''' </summary>
    Public NotInheritable Class ColumnTypeEnum
        Private Sub New()
        End Sub

        Public Enum Values As Integer
            ''' <summary>Excel decides the type of each value.</summary>
            General = 1
            ''' <summary>Every value is kept as text.</summary>
            Text = 2
            ''' <summary>Text that Excel may still recognise (numbers, dates); read as General.</summary>
            SmartTextColored = 1
            Skip = 9
        End Enum
    End Class

End Namespace
