Namespace Tools.OfficeIntegration.Word

    ' The Word automation constants the late-bound document code passes to Word, with the
    ' numbers of Word's object model.

    Public Enum WdLineStyle
        ''' <summary>
        ''' Because the document code is late-bound, these values reach Word as plain integers, so
        ''' an entry's number, not its name, decides what Word does.
        ''' </summary>
        wdLineStyleNone = 0
        wdLineStyleSingle = 1
    End Enum

    ''' <summary>
    ''' The border indexes run from -1 down to -8, so a loop over all of them counts downward from
    ''' wdBorderTop to wdBorderDiagonalUp.
    ''' </summary>
    Public Enum WdBorderType
        wdBorderTop = -1
        wdBorderLeft = -2
        wdBorderBottom = -3
        wdBorderRight = -4
        wdBorderHorizontal = -5
        wdBorderVertical = -6
        wdBorderDiagonalDown = -7
        wdBorderDiagonalUp = -8
    End Enum

    ''' <summary>
    ''' Only two widths are declared, and any other width must be added with Word's own number.
    ''' </summary>
    Public Enum WdLineWidth
        wdLineWidth050pt = 4
        wdLineWidth150pt = 12
    End Enum

    Public Enum WdCellVerticalAlignment
        wdCellAlignVerticalTop = 0
        wdCellAlignVerticalCenter = 1
    End Enum

    Public Enum WdColor
        wdColorAutomatic = -16777216
        wdColorGray20 = 13421772
        wdColorWhite = 16777215
    End Enum

    Public Enum WdOrientation
        wdOrientPortrait = 0
        wdOrientLandscape = 1
    End Enum

    Public Enum WdParagraphAlignment
        wdAlignParagraphLeft = 0
        wdAlignParagraphCenter = 1
        wdAlignParagraphRight = 2
    End Enum

    ''' <summary>
    ''' The values skip numbers, so each member must keep Word's exact number; renumbering them in
    ''' sequence would make Word save in another format.
    ''' </summary>
    Public Enum WdSaveFormat
        wdFormatDocument = 0
        wdFormatTemplate = 1
        wdFormatHTML = 8
        wdFormatXMLDocumentMacroEnabled = 13
    End Enum

    ''' <summary>
    ''' Only the cell unit is declared.
    ''' </summary>
    Public Enum WdUnits
        wdCell = 12
    End Enum

    Public Enum WdWindowState
        wdWindowStateNormal = 0
        wdWindowStateMaximize = 1
        wdWindowStateMinimize = 2
    End Enum

End Namespace
