' Shows one image unscaled in a PictureBox at the parameters' padding offset. Without an image the
' PictureBox is disposed and never added.
Imports System.Drawing
Imports System.Windows.Forms

Namespace Panels
Public Class ImagePanel
  Inherits BasePanel

  Private m_Image As PictureBox

  Public Sub New(ownerTooltip As Tooltip)
    MyBase.New(ownerTooltip)
    m_Image = New PictureBox()
    m_Image.Padding = New Padding(0)
    m_Image.Margin = New Padding(0)
  End Sub

  Public Overrides Sub OnFillData(parameters As Object)
    Dim p = DirectCast(parameters, Params)

    If p.Image IsNot Nothing Then
      ' Margin is zero from the constructor, so this is the padding corner.
      m_Image.Location = New Point(p.Padding.Left + m_Image.Margin.Left, p.Padding.Top + m_Image.Margin.Top)
      m_Image.Image = p.Image
      ' Normal mode with a size equal to the image shows it at its own pixel size, with no
      ' stretching.
      m_Image.SizeMode = PictureBoxSizeMode.Normal
      m_Image.Size = p.Image.Size
      Me.AddControl(m_Image)
    Else
      m_Image.Dispose()
    End If

  End Sub

  Public Class Params
    Inherits BaseParams

    Public Image As Image
    Public Sub New()
    End Sub
    Public Sub New(imageValue As Image)
      Me.Image = imageValue
    End Sub

    Public Overrides Function Equals(obj As Object) As Boolean
      If ((TypeOf obj Is ImagePanel.Params) = False) Then
        Return False
      End If

      Dim p = DirectCast(obj, Params)
      ' Object.Equals counts two missing images as equal.
      Return (MyBase.Equals(obj) AndAlso Object.Equals(Me.Image, p.Image))
    End Function
  End Class
End Class
End Namespace
