' Shows plain tooltip text in an auto-sized label placed at the parameters' padding corner.
' OnFillData first lets the label size itself. AdjustSize rewraps the text only when that width
' exceeds MaxWidth percent of the screen's working width. Empty text disposes the label instead of
' adding it.
Imports System.Drawing
Imports System.Windows.Forms

Namespace Panels
Public Class Text
  Inherits BasePanel

  Protected m_Caption As Label
  Protected m_Icon As IconPanel

  Public Sub New(ownerTooltip As Tooltip)
    MyBase.New(ownerTooltip)
    m_Caption = New Label()
    m_Caption.AutoSize = True
    m_Caption.TextAlign = ContentAlignment.MiddleLeft
    m_Caption.Margin = New Padding(0)
    m_Caption.Padding = New Padding(0)
    m_Caption.UseCompatibleTextRendering = False
    m_Caption.UseMnemonic = False
  End Sub

  Public Overrides Sub OnFillData(parameters As Object)
    Dim p = DirectCast(parameters, Params)

    If p.Text.Length > 0 Then
      m_Caption.Location = New Point(p.Padding.Left + m_Caption.Margin.Left, p.Padding.Top + m_Caption.Margin.Top)
      m_Caption.Text = p.Text
      Me.AddControl(m_Caption)

      ' Turns the percentage into a fraction: 70 becomes 0.7, so a 1920-pixel working area allows
      ' 1344 pixels.
      Dim maxSize As Double = p.MaxWidth / 100.0F
      Dim width = Screen.GetWorkingArea(m_Caption).Width
      If (width * maxSize) < m_Caption.Width Then
        AdjustSize(maxSize)
      End If
    Else
      m_Caption.Dispose()
    End If
  End Sub

  Private Sub AdjustSize(maxWidth As Double)
    Dim measured As SizeF
    Using g As Graphics = m_Caption.CreateGraphics()
      ' The wrap width leaves out the label's horizontal padding, which is added back below.
      measured = g.MeasureString(m_Caption.Text, m_Caption.Font, CInt(Screen.GetWorkingArea(m_Caption).Width * maxWidth - m_Caption.Padding.Horizontal))
    End Using
    measured.Width += m_Caption.Padding.Horizontal + m_Caption.Margin.Horizontal
    measured.Height += m_Caption.Padding.Vertical + m_Caption.Margin.Vertical + 1
    ' AutoSize is turned off so the label keeps the measured, wrapped size instead of resizing to
    ' its single-line text.
    m_Caption.AutoSize = False
    m_Caption.Size = New Size(CInt(measured.Width), CInt(measured.Height))
  End Sub

  Public Class Params
    Inherits BaseParams

    Public [Text] As String
    ''' <summary>
    ''' A plain field, unlike RichText's clamped property, so values outside 0..100 pass straight
    ''' through.
    ''' </summary>
    Public MaxWidth As Integer = 70

    Public Sub New()
    End Sub
    Public Sub New(textValue As String)
      Me.Text = textValue
    End Sub

    Public Overrides Function Equals(obj As Object) As Boolean
      If ((TypeOf obj Is Params) = False) Then
        Return False
      End If
      Dim p = DirectCast(obj, Params)
      Return (MyBase.Equals(obj) AndAlso String.Equals(Me.Text, p.Text) AndAlso Me.MaxWidth.Equals(p.MaxWidth))
    End Function
  End Class
End Class
End Namespace
