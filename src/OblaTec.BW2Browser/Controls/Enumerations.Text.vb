' Two enumerations: horizontal text alignment, and a byte-backed text format kind.
Namespace Controls
    Public Enum TextAlignment
        Left
        Center
        Right
    End Enum

    Public Enum TextFormatType As Byte
        Text
        Rtf
        FormattedText
    End Enum
End Namespace
