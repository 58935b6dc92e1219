' Exposes a report Shape control as designer properties: fill colour, corner rounding, line
' settings and shape style. SetControl loads these from the control, and OnPropertyChanged writes
' each edit back, with m_IgnorePropertyChange keeping the loading from counting as edits.
' RoundingRadius is editable only while the control's style is a rounded rectangle. Both methods
' apply this rule, so the read-only state follows the style when the control is loaded and
' whenever the style changes.
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Infos
Imports OblaTec.BW2Browser.Tools
Imports GrapeCity.ActiveReports.Controls
Imports GrapeCity.ActiveReports.SectionReportModel

Namespace Reports.ActiveReport.Designer
  Friend Class EditShape
    Inherits EditBase


#Region "Internal - Properties"

    '''--------------------------------------------------------------------------------
    ''' <summary>
    '''  Creates all required properties for the edited contol
    ''' </summary>
    ''' 
    '''--------------------------------------------------------------------------------
    Protected Overrides Sub OnCreate()

      MyBase.OnCreate()

      Properties.Add("BackColor", BusinessProperty.BusinessPropertyDataTypeEnum.tColor, True, PropertyInfo.ContentType.ctNormal, 0)
      Properties.Add("RoundingRadius", BusinessProperty.BusinessPropertyDataTypeEnum.tInteger, True, PropertyInfo.ContentType.ctNormal, 0)
      ' LineColor, LineStyle and LineWeight are used below but not added by name here, so they
      ' have to come from AddLineSettings or the base.
      AddLineSettings("")
      Properties.Add("ShapeStyle", BusinessProperty.BusinessPropertyDataTypeEnum.tInteger, True, PropertyInfo.ContentType.ctNormal, 0)
      ' The values 0 to 2 are stored in ShapeStyle and cast directly onto the control's Style; the
      ' first entry is preselected.
      Dim _Items As New ListItems(True)
      _Items.Add(0, "Rectangle")
      _Items.Add(1, "Ellipse")
      _Items.Add(2, "RoundRectangle")
      _Items(0).Selected = True
      Properties("ShapeStyle").ListItems = _Items

    End Sub

    '''--------------------------------------------------------------------------------
    ''' <summary>
    '''   Initialize the control
    ''' </summary>
    ''' <param name="Control"></param>
    ''' 
    '''--------------------------------------------------------------------------------
    Friend Overrides Sub SetControl(ByVal Control As Object)

      m_Type = Type.Control
      MyBase.SetControl(Control)

      Try

        m_IgnorePropertyChange = True
        m_Control = CType(Control, Shape)

        Properties("ShapeStyle").ManagedValue = CInt(m_Control.Style)

        Properties("BackColor").ManagedValue = m_Control.BackColor

        With Properties("RoundingRadius")
          .ManagedValue = m_Control.RoundingRadius
          ' The read-only state is taken from the control's style, not from the ShapeStyle
          ' property written above.
          .ReadOnly = Not (m_Control.Style = ShapeType.RoundRect)
        End With

        Properties("LineColor").ManagedValue = m_Control.LineColor
        Properties("LineStyle").ManagedValue = CInt(m_Control.LineStyle)
        Properties("LineWeight").ManagedValue = m_Control.LineWeight

      Finally
        m_IgnorePropertyChange = False
      End Try

    End Sub

    '''--------------------------------------------------------------------------------
    ''' <summary>
    '''  Reacts on property change
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="OldValue"></param>
    ''' 
    '''--------------------------------------------------------------------------------
    Protected Overrides Sub OnPropertyChanged(ByVal sender As BusinessProperty, ByVal OldValue As Object)

      If (Not m_IgnorePropertyChange) AndAlso (m_Control IsNot Nothing) Then

        Select Case sender.Name
          Case "BackColor" : m_Control.BackColor = sender.Value
          ' RoundingRadius is held as an integer and cast to CornersRadius for the control.
          Case "RoundingRadius" : m_Control.RoundingRadius = CType(CInt(sender.Value), CornersRadius)
          Case "LineColor" : m_Control.LineColor = sender.Value
          Case "LineStyle" : m_Control.LineStyle = CInt(sender.Value)
          Case "LineWeight" : m_Control.LineWeight = Convert.ToSingle(CDec(sender.Value))
          Case "ShapeStyle"
            ' The style is written first and then read back from the control, so RoundingRadius
            ' unlocks only when the control now reports RoundRect.
            m_Control.Style = CInt(sender.Value)
            Properties("RoundingRadius").ReadOnly = Not (m_Control.Style = ShapeType.RoundRect)
        End Select

        MyBase.OnPropertyChanged(sender, OldValue)

      End If

    End Sub

#End Region

#Region "Private - Members"

    Private m_Control As Shape = Nothing

#End Region

  End Class
End Namespace
