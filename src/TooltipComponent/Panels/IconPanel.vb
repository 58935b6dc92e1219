' Draws one icon on a transparent, borderless panel that starts at the icon's size. OnPaint starts
' from the top-left corner and moves the icon inside the panel according to Alignment.
Imports System.Drawing
Imports System.Windows.Forms

Namespace Panels
Public Class IconPanel
  Inherits Panel

  Private m_Icon As Icon
  Public Alignment As ContentAlignment = ContentAlignment.MiddleLeft

  ''' <summary>
  ''' Hidden so an icon is always supplied.
  ''' </summary>
  Private Sub New()
  End Sub

  Public Sub New(iconValue As Icon)
    m_Icon = iconValue
    Me.Size = iconValue.Size
    Me.BorderStyle = System.Windows.Forms.BorderStyle.None
    Me.BackColor = Color.Transparent
  End Sub

  Protected Overrides Sub OnPaint(e As PaintEventArgs)
    MyBase.OnPaint(e)
    Dim pos = New Point(0, 0)

    If {ContentAlignment.BottomCenter, ContentAlignment.BottomLeft, ContentAlignment.BottomRight}.Contains(Me.Alignment) Then
      pos.Y = Me.Height - m_Icon.Height
    End If

    If {ContentAlignment.MiddleCenter, ContentAlignment.MiddleLeft, ContentAlignment.MiddleRight}.Contains(Me.Alignment) Then
      ' Middle rows centre vertically, and CInt rounds halves to even: a 21-pixel panel with a
      ' 16-pixel icon gives 10.5 - 8 = 2.5, drawn at 2.
      pos.Y = CInt(Me.Height / 2 - m_Icon.Height / 2)
    End If

    If {ContentAlignment.BottomCenter, ContentAlignment.MiddleCenter, ContentAlignment.TopCenter}.Contains(Me.Alignment) Then
      pos.X = CInt(Me.Width / 2 - m_Icon.Width / 2)
    End If

    If {ContentAlignment.TopRight, ContentAlignment.MiddleRight, ContentAlignment.BottomRight}.Contains(Me.Alignment) Then
      pos.X = Me.Width - m_Icon.Width
    End If

    e.Graphics.DrawIcon(m_Icon, pos.X, pos.Y)
  End Sub

End Class
End Namespace
