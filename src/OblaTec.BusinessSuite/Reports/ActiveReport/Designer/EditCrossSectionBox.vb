' Exposes a report CrossSectionBox control as editable designer properties. OnCreate registers the
' line settings, the two corner points as four decimal coordinates, and a radius. SetControl
' copies the control's current values into these properties, and OnPropertyChanged writes each
' later edit back to the control. Edits have no effect until SetControl has run, because
' OnPropertyChanged does nothing while m_Control is Nothing. Both methods share the inherited
' m_IgnorePropertyChange flag, which keeps the loading of values from being treated as user edits.
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Infos
Imports GrapeCity.ActiveReports.SectionReportModel

Namespace Reports.ActiveReport.Designer
  Friend Class EditCrossSectionBox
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

      ' LineColor, LineStyle and LineWeight are read and written below but not added by name here,
      ' so they have to come from AddLineSettings or MyBase.OnCreate.
      AddLineSettings("")
      Properties.Add("StartX", BusinessProperty.BusinessPropertyDataTypeEnum.tDecimal, True, PropertyInfo.ContentType.ctNormal, 0)
      Properties.Add("StartY", BusinessProperty.BusinessPropertyDataTypeEnum.tDecimal, True, PropertyInfo.ContentType.ctNormal, 0)
      Properties.Add("EndX", BusinessProperty.BusinessPropertyDataTypeEnum.tDecimal, True, PropertyInfo.ContentType.ctNormal, 0)
      Properties.Add("EndY", BusinessProperty.BusinessPropertyDataTypeEnum.tDecimal, True, PropertyInfo.ContentType.ctNormal, 0)
      ' Radius is kept as a plain integer; OnPropertyChanged casts it to CornersRadius when
      ' writing it back.
      Properties.Add("Radius", BusinessProperty.BusinessPropertyDataTypeEnum.tInteger, True, PropertyInfo.ContentType.ctNormal, 0)

    End Sub

    '''--------------------------------------------------------------------------------
    ''' <summary>
    '''   Initialize the control
    ''' </summary>
    ''' <param name="Control"></param>
    ''' 
    '''--------------------------------------------------------------------------------
    Friend Overrides Sub SetControl(ByVal Control As Object)

      ' Set before the base call so that MyBase.SetControl already sees the object kind.
      m_Type = Type.Control
      MyBase.SetControl(Control)

      Try

        ' While the flag is set, OnPropertyChanged skips every change, so filling the properties
        ' does not write the same values back into the control.
        m_IgnorePropertyChange = True
        ' A control of another type throws InvalidCastException here; the Finally block still
        ' clears the flag.
        m_Control = CType(Control, CrossSectionBox)

        Properties("LineColor").ManagedValue = m_Control.LineColor
        Properties("LineStyle").ManagedValue = CInt(m_Control.LineStyle)
        Properties("LineWeight").ManagedValue = m_Control.LineWeight
        ' Each point coordinate passes through ValidateUnit before it is shown in a property.
        Properties("StartX").ManagedValue = ValidateUnit(m_Control.Start.X)
        Properties("StartY").ManagedValue = ValidateUnit(m_Control.Start.Y)
        Properties("EndX").ManagedValue = ValidateUnit(m_Control.End.X)
        Properties("EndY").ManagedValue = ValidateUnit(m_Control.End.Y)
        Properties("Radius").ManagedValue = m_Control.Radius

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
          Case "LineColor" : m_Control.LineColor = sender.Value
          Case "LineStyle" : m_Control.LineStyle = CInt(sender.Value)
          Case "LineWeight" : m_Control.LineWeight = Convert.ToSingle(CDec(sender.Value))
          ' Coordinates go back through AssertInch, the reverse of ValidateUnit in SetControl;
          ' only the edited coordinate of the point changes.
          Case "StartX" : m_Control.Start = New PointF(AssertInch(CSng(sender.Value)), m_Control.Start.Y)
          Case "StartY" : m_Control.Start = New PointF(m_Control.Start.X, AssertInch(CSng(sender.Value)))
          Case "EndX" : m_Control.End = New PointF(AssertInch(CSng(sender.Value)), m_Control.End.Y)
          Case "EndY" : m_Control.End = New PointF(m_Control.End.X, AssertInch(CSng(sender.Value)))
          Case "Radius" : m_Control.Radius = CType(CInt(sender.Value), GrapeCity.ActiveReports.Controls.CornersRadius)
        End Select

        ' The base handler runs only after the control has been updated, and only for changes that
        ' passed the guard above.
        MyBase.OnPropertyChanged(sender, OldValue)

      End If

    End Sub

#End Region

#Region "Private - Members"

    Private m_Control As CrossSectionBox = Nothing

#End Region

  End Class
End Namespace
