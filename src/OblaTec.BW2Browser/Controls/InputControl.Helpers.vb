Imports System.Drawing

Namespace Controls

    Partial Public Class InputControl

        ''' <summary>
        ''' The alignment as System.Web.UI.WebControls.HorizontalAlignment number (Left 1, Center
        ''' 2, Right 3), as the web layout export writes it.
        ''' </summary>
        Friend Shared Function ToWebHorizontalAlignment(ByVal Alignment As TextAlignment) As Integer
            Select Case Alignment
                Case TextAlignment.Center : Return 2
                Case TextAlignment.Right : Return 3
                Case Else : Return 1
            End Select
        End Function

        ''' <summary>
        ''' Where this control lies relative to the top-level window that holds the container's box
        ''' (the sum of the box's and its parents' locations, plus the control's own position), so a
        ''' background pattern drawn by several controls lines up.
        ''' </summary>
        Private Function CalculateOffset(ByVal Container As Forms.ControlContainer) As Point
            Dim x As Integer = Position.X
            Dim y As Integer = Position.Y
            Dim c As System.Windows.Forms.Control = If(Container Is Nothing, Nothing, Container.WinControl)
            Do While c IsNot Nothing
                If c.Parent IsNot Nothing Then
                    x += c.Location.X
                    y += c.Location.Y
                End If
                c = c.Parent
            Loop
            Return New Point(x, y)
        End Function

        ''' <summary>
        ''' Whether the control sits in a container box (Container) or directly on a form.
        ''' </summary>
        Private Shared Function GetControlContext(ByVal Container As Forms.ControlContainer) As Global.OblaTec.BW2Browser.Skin.ControlContext
            If TypeOf Container Is Forms.Container Then Return Global.OblaTec.BW2Browser.Skin.ControlContext.Container
            Return Global.OblaTec.BW2Browser.Skin.ControlContext.Form
        End Function

        ''' <summary>
        ''' The area the background is laid out in: the client area of the container's box (the
        ''' control's own area without a box).
        ''' </summary>
        Private Function GetBaseRectangle(ByVal Container As Forms.ControlContainer) As Rectangle
            Dim box As System.Windows.Forms.Control = If(Container Is Nothing, Nothing, Container.WinControl)
            If box Is Nothing Then Return New Rectangle(Point.Empty, Size)
            Return New Rectangle(Point.Empty, box.ClientSize)
        End Function

    End Class

End Namespace
