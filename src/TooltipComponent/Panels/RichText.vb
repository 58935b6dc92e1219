' Shows rich text in a tooltip box and sizes it to wrap within a share of the screen. OnFillData
' hides the box when the text is empty. Otherwise it sets Html and calls AdjustSize with the
' parameters' MaxWidth percentage.
Imports System.Drawing
Imports System.Windows.Forms

Namespace Panels
Public Class RichText
  Inherits BasePanel

  'Text
  Private m_RTFBox As TooltipComponent.Utils.RichTextBox

  Public Sub New(ownerTooltip As Tooltip)
    MyBase.New(ownerTooltip)
    m_RTFBox = New TooltipComponent.Utils.RichTextBox(ownerTooltip)
    AddControl(m_RTFBox)
  End Sub

  Public Overrides Sub OnFillData(parameters As Object)
    Dim p = DirectCast(parameters, Params)

    If p.Text.Length > 0 Then
      m_RTFBox.Visible = True
      m_RTFBox.Html = p.Text
      AdjustSize(p.MaxWidth)
    Else
      m_RTFBox.Visible = False
    End If
  End Sub

  Friend Sub AdjustSize(maxWidth As Integer)
    ' MaxWidth is a percentage: on a 1920-pixel-wide working area, 70 gives a wrap limit of 1344
    ' pixels.
    Dim workingWidth = CInt(Screen.GetWorkingArea(m_RTFBox).Width * 0.01 * maxWidth)
    Dim measured As SizeF
    Using g = m_RTFBox.CreateGraphics()
      measured = g.MeasureString(m_RTFBox.Text, m_RTFBox.Font, workingWidth)
    End Using
    ' Width is set first so the character positions below reflect wrapping at that width.
    m_RTFBox.Size = New Size(CInt(measured.Width), 15)

    Dim height = 15 + m_RTFBox.GetPositionFromCharIndex(m_RTFBox.TextLength).Y - m_RTFBox.GetPositionFromCharIndex(0).Y
    ' Caps the height at a third of the working area, for example 360 on a 1080-pixel-high screen.
    height = Math.Min(Screen.GetWorkingArea(m_RTFBox).Height \ 3, height)
    m_RTFBox.Size = New Size(m_RTFBox.Width, height)
  End Sub

  Public Class Params
    Inherits BaseParams

    Private m_MaxWidth As Integer = 70

    Public [Text] As String
    Public Property MaxWidth As Integer
      Get
        Return m_MaxWidth
      End Get
      Set
        ' Clamped to 0..100, so 150 becomes 100 and -5 becomes 0.
        m_MaxWidth = Math.Min(100, Math.Max(0, Value))
      End Set
    End Property

    Public Sub New(textValue As String)
      Me.Text = textValue
    End Sub

    Public Overrides Function Equals(obj As Object) As Boolean
      If ((TypeOf obj Is RichText.Params) = False) Then
        Return False
      End If
      Dim p = DirectCast(obj, Params)
      Return (MyBase.Equals(obj) AndAlso Me.Text.Equals(p.Text) AndAlso m_MaxWidth.Equals(p.m_MaxWidth))
    End Function
  End Class
End Class
End Namespace
