' Holds the settings for drawing one text: font style, horizontal and vertical alignment,
' trimming, a fallback-display flag and a caption state. Each constructor sets only some of these,
' and the rest keep their field initializers, which are Regular style, centered in both
' directions, EllipsisCharacter trimming and no fallback.
Namespace Skin
Public Class TextRenderInfo
    Public TextStyle As System.Drawing.FontStyle = System.Drawing.FontStyle.Regular
    Public TextAlignmentHorizontal As TextAlignment = TextAlignment.Center
    Public TextAlignmentVertical As TextAlignment = TextAlignment.Center
    Public Ellipsis As System.Drawing.StringTrimming = System.Drawing.StringTrimming.EllipsisCharacter

    Public IsFallbackValueDisplayed As Boolean = False

    ''' <summary>
    ''' Trimming can be left out and then defaults to EllipsisCharacter, the same as the field
    ''' initializer.
    ''' </summary>
    Sub New(aHorizontal As TextAlignment, aVertical As TextAlignment, Optional ellipsis As System.Drawing.StringTrimming = System.Drawing.StringTrimming.EllipsisCharacter)
        TextAlignmentHorizontal = aHorizontal
        TextAlignmentVertical = aVertical
        Me.Ellipsis = ellipsis
    End Sub
    Sub New(aHorizontal As TextAlignment, aVertical As TextAlignment, IsFallbackValueDisplayed As Boolean, Optional ellipsis As System.Drawing.StringTrimming = System.Drawing.StringTrimming.EllipsisCharacter)
        TextAlignmentHorizontal = aHorizontal
        TextAlignmentVertical = aVertical
        Me.Ellipsis = ellipsis
        Me.IsFallbackValueDisplayed = IsFallbackValueDisplayed
    End Sub
    ''' <summary>
    ''' Only the flag is set, so alignment stays centered in both directions.
    ''' </summary>
    Sub New(IsFallbackValueDisplayed As Boolean)
        Me.IsFallbackValueDisplayed = IsFallbackValueDisplayed
    End Sub
    ''' <summary>
    ''' This constructor and the one that takes only cState leave IsFallbackValueDisplayed False.
    ''' </summary>
    Sub New(aHorizontal As TextAlignment, aVertical As TextAlignment, cState As CaptionState, Optional ellipsis As System.Drawing.StringTrimming = System.Drawing.StringTrimming.EllipsisCharacter)
        TextAlignmentHorizontal = aHorizontal
        TextAlignmentVertical = aVertical
        Me.Ellipsis = ellipsis
        Me.cState = cState
    End Sub
    Sub New(cState As CaptionState)
        Me.cState = cState
    End Sub
    ''' <summary>
    ''' Has no initializer, so it keeps its default value unless a constructor that takes cState is
    ''' used.
    ''' </summary>
    Public cState As CaptionState
End Class
End Namespace
