' Declares the refresh-level enum and the event delegate signatures shared by Control.
Option Explicit On
Option Strict On

Namespace Forms
    Partial Public Class Control

        ''' <summary>
        ''' Levels are plain integers with gaps between them, so code can compare them numerically.
        ''' </summary>
        Public Enum RefreshControlLevel As Integer
            AfterOnRefresh = 0
            PaintBackground = 1
            PaintDecorations = 5
            PaintText = 10
            PaintTextOverlay = 15
            PaintSelection = 20
        End Enum

        ''' <summary>
        ''' Position and Size are passed ByRef so that a handler can change the resulting placement.
        ''' </summary>
        Public Delegate Sub ResizeEventHandler(ByVal sender As Control, ByRef Position As System.Drawing.Point, ByRef Size As System.Drawing.Size)
        Public Delegate Sub SelectedItemIDChangedEventHandler(ByVal sender As Control, ByVal NewID As Long)
        Public Delegate Sub SelectionChangedEventHandler(ByVal sender As Control)
        Public Delegate Sub ShowEventHandler(ByVal sender As Control)

    End Class
End Namespace
