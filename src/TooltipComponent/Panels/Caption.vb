' Builds a tooltip caption row from an optional icon and a bold label, both placed at the
' parameters' top-left padding. OnFillData casts its argument to Caption.Params and adds the icon
' first. It then moves the label right by the icon's width, and down to centre it when the icon is
' taller. An empty caption disposes the label instead of adding it.
Imports System.Drawing
Imports System.Windows.Forms

Namespace Panels
Public Class Caption
  Inherits BasePanel

  Protected m_Caption As Label
  Protected m_Icon As IconPanel

  Public Sub New(ownerTooltip As Tooltip)
    MyBase.New(ownerTooltip)
    m_Caption = New Label()
    m_Caption.AutoSize = True
    m_Caption.Font = New System.Drawing.Font(m_Caption.Font, FontStyle.Bold)
    m_Caption.TextAlign = ContentAlignment.MiddleLeft
    m_Caption.Margin = New Padding(0)
    m_Caption.Padding = New Padding(0)
    m_Caption.UseCompatibleTextRendering = False
    ' Mnemonics are off so an ampersand in the caption shows as written.
    m_Caption.UseMnemonic = False
  End Sub

  Public Overrides Sub OnFillData(parameters As Object)
    Dim p = DirectCast(parameters, Params)

    If p.Icon IsNot Nothing Then
      Dim pan = New IconPanel(p.Icon)
      pan.Margin = New Padding(0)
      pan.Location = New Point(p.Padding.Left, p.Padding.Top)
      Me.AddControl(pan)
    End If

    If p.Caption.Length > 0 Then
      m_Caption.Location = New Point(p.Padding.Left, p.Padding.Top)
      m_Caption.Text = p.Caption
      Me.AddControl(m_Caption)

      If p.Icon IsNot Nothing Then
        Dim offset = New Size()
        offset.Width = p.Icon.Width

        If p.Icon.Height > m_Caption.Height Then
          ' Half the height difference, rounded up: a 32-pixel icon and a 13-pixel label give (32
          ' - 13) / 2 = 9.5, so the label moves down 10.
          offset.Height = CInt(Math.Ceiling((p.Icon.Height - m_Caption.Height) / 2))
        End If
        m_Caption.Location = Point.Add(m_Caption.Location, offset)
      End If
    Else
      m_Caption.Dispose()
    End If
  End Sub

  <System.Diagnostics.DebuggerDisplay("Caption: {Caption}")>
  Public Class Params
    Inherits BaseParams

    Public Icon As Icon
    Public [Caption] As String

    Public Sub New()
    End Sub
    Public Sub New(captionText As String)
      Me.Caption = captionText
    End Sub
    Public Sub New(captionText As String, iconValue As Icon)
      Me.New(captionText)
      Me.Icon = iconValue
    End Sub

    Public Overrides Function Equals(obj As Object) As Boolean
      If ((TypeOf obj Is Params) = False) Then
        Return False
      End If

      Dim p = DirectCast(obj, Params)
      ' Two missing icons count as equal, but a missing icon here against a present one does not.
      Dim iconEqual = (If(Me.Icon Is Nothing AndAlso p.Icon Is Nothing, True, If(Me.Icon IsNot Nothing, Me.Icon.Equals(p.Icon), False)))
      Return (MyBase.Equals(obj) AndAlso iconEqual AndAlso String.Equals(Me.Caption, p.Caption))
    End Function
  End Class
End Class
End Namespace
