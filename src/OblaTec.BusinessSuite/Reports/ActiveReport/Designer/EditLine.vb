' Edits a report Line control through designer properties, keeping two views of it in step: the
' endpoints X1, Y1, X2 and Y2, and the generic Position and Size properties. SetControl loads the
' control, then ResetStandardPositioning derives Position from the first endpoint and Size from
' the line's direction. OnPropertyChanged forwards style edits straight to the control. It sends
' geometry edits to AdjustLeftPointPosition for the first endpoint or Position, or to
' AdjustLineSizes for the second endpoint or Size; these update the control and mirror the value
' into the paired property. Every method that writes properties sets m_IgnorePropertyChange, so
' its own writes are not handled as new edits.
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Infos
Imports OblaTec.BW2Browser.Tools
Imports GrapeCity.ActiveReports.SectionReportModel

Namespace Reports.ActiveReport.Designer
  Friend Class EditLine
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

      Properties.Add("LineColor", BusinessProperty.BusinessPropertyDataTypeEnum.tColor, True, PropertyInfo.ContentType.ctNormal, 0)
      Properties.Add("LineStyle", BusinessProperty.BusinessPropertyDataTypeEnum.tInteger, True, PropertyInfo.ContentType.ctNormal, 0)
      ' The list values 0 to 5 are the integers stored in LineStyle and cast onto the control's
      ' LineStyle; the first entry is preselected.
      Dim _Items As New ListItems(True)
      _Items.Add(0, "Transparent")
      _Items.Add(1, "Solid")
      _Items.Add(2, "Dash")
      _Items.Add(3, "Dot")
      _Items.Add(4, "DashDot")
      _Items.Add(5, "DashDotDot")
      _Items(0).Selected = True
      Properties("LineStyle").ListItems = _Items
      Properties.Add("LineWeight", BusinessProperty.BusinessPropertyDataTypeEnum.tDecimal, True, PropertyInfo.ContentType.ctNormal, 0)
      Properties.Add("AnchorBottom", BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean, True, PropertyInfo.ContentType.ctNormal, 0)
      Properties.Add("X1", BusinessProperty.BusinessPropertyDataTypeEnum.tDecimal, True, PropertyInfo.ContentType.ctNormal, 0)
      Properties.Add("X2", BusinessProperty.BusinessPropertyDataTypeEnum.tDecimal, True, PropertyInfo.ContentType.ctNormal, 0)
      Properties.Add("Y1", BusinessProperty.BusinessPropertyDataTypeEnum.tDecimal, True, PropertyInfo.ContentType.ctNormal, 0)
      Properties.Add("Y2", BusinessProperty.BusinessPropertyDataTypeEnum.tDecimal, True, PropertyInfo.ContentType.ctNormal, 0)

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
        m_Control = CType(Control, Line)

        Properties("LineColor").ManagedValue = m_Control.LineColor
        Properties("LineStyle").ManagedValue = CInt(m_Control.LineStyle)
        Properties("LineWeight").ManagedValue = m_Control.LineWeight
        Properties("AnchorBottom").ManagedValue = m_Control.AnchorBottom
        ' Endpoints are shown after ValidateUnit; every path back to the control runs them through
        ' AssertInch.
        Properties("X1").ManagedValue = ValidateUnit(m_Control.X1)
        Properties("X2").ManagedValue = ValidateUnit(m_Control.X2)
        Properties("Y1").ManagedValue = ValidateUnit(m_Control.Y1)
        Properties("Y2").ManagedValue = ValidateUnit(m_Control.Y2)

        ' Called last, after all four endpoints and LineWeight are loaded, because it derives
        ' Position and Size from them.
        ResetStandardPositioning()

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
          Case "AnchorBottom" : m_Control.AnchorBottom = CBool(sender.Value)
          ' Position and the first endpoint are the same point, so either edit goes through one
          ' handler that keeps both in step.
          Case "Position.x", "Position.y", "X1", "Y1" : AdjustLeftPointPosition(sender)
          ' Size is only editable for a vertical or horizontal line; AdjustLineSizes turns a Size
          ' edit into the second endpoint or the weight.
          Case "X2", "Y2", "Size.Width", "Size.Height" : AdjustLineSizes(sender)
        End Select

        MyBase.OnPropertyChanged(sender, OldValue)

      End If

    End Sub

#End Region

#Region "Private - Members"

    ''' <summary>
    ''' Set only by SetControl; until then OnPropertyChanged ignores every change.
    ''' </summary>
    Private m_Control As Line = Nothing

#End Region

#Region "Private - Methods"

    '''--------------------------------------------------------------------------------
    ''' <summary>
    '''  Resets property readonly status
    ''' </summary>
    ''' 
    '''--------------------------------------------------------------------------------
    Private Sub ResetStandardPositioning()

      Try

        m_IgnorePropertyChange = True

        ' The values are read from the properties, not from the control, so they are in displayed
        ' units.
        Dim _X1 As Decimal = Properties("X1").Value
        Dim _X2 As Decimal = Properties("X2").Value
        Dim _Y1 As Decimal = Properties("Y1").Value
        Dim _Y2 As Decimal = Properties("Y2").Value

        ' Position always equals the first endpoint, even when X2 or Y2 is the smaller coordinate.
        Properties("Position.x").ManagedValue = _X1
        Properties("Position.y").ManagedValue = _Y1
        ' A diagonal line gets no box size: Size is cleared and made read-only. For a vertical
        ' line from (1, 1) to (1, 3), Width shows LineWeight and Height shows 3 - 1 = 2. Reversed
        ' ends, from (1, 3) to (1, 1), give a Height of -2. A horizontal line swaps the roles of
        ' Width and Height. When both ends coincide, the vertical branch wins, giving Width =
        ' LineWeight and Height = 0.
        Dim _CanResize As Boolean = (_X1 <> _X2) AndAlso (_Y1 <> _Y2)
        If _CanResize Then
          Properties("Size.Width").ManagedValue = Nothing
          Properties("Size.Height").ManagedValue = Nothing
        Else
          If _X1 = _X2 Then
            Properties("Size.Width").ManagedValue = CDec(Properties("LineWeight").Value)
            Properties("Size.Height").ManagedValue = _Y2 - _Y1
          ElseIf _Y1 = _Y2 Then
            Properties("Size.Width").ManagedValue = _X2 - _X1
            Properties("Size.Height").ManagedValue = CDec(Properties("LineWeight").Value)
          End If
        End If
        Properties("Size.Width").ReadOnly = _CanResize
        Properties("Size.Height").ReadOnly = _CanResize

      Finally
        m_IgnorePropertyChange = False
      End Try

    End Sub

    '''--------------------------------------------------------------------------------
    ''' <summary>
    '''  Adjusts line position
    ''' </summary>
    ''' <param name="Prop"></param>
    ''' 
    '''--------------------------------------------------------------------------------
    Private Sub AdjustLeftPointPosition(ByVal Prop As BusinessProperty)

      Try

        m_IgnorePropertyChange = True
        ' The value is converted once with AssertInch for the control, while the mirrored property
        ' receives the value as entered.
        Dim _Position As Single = AssertInch(CSng(Prop.Value))

        Select Case Prop.Name
          Case "X1", "Position.x"
            m_Control.X1 = _Position
            If Prop.Name = "Position.x" Then
              Properties("X1").ManagedValue = CDec(Prop.Value)
            Else
              Properties("Position.x").ManagedValue = CDec(Prop.Value)
            End If

          Case "Y1", "Position.y"
            m_Control.Y1 = _Position
            If Prop.Name = "Position.y" Then
              Properties("Y1").ManagedValue = CDec(Prop.Value)
            Else
              Properties("Position.y").ManagedValue = CDec(Prop.Value)
            End If
        End Select

        ' Moving the first endpoint can change the line's direction and length, so Size and its
        ' read-only state are derived again.
        ResetStandardPositioning()

      Finally
        m_IgnorePropertyChange = False
      End Try

    End Sub

    '''--------------------------------------------------------------------------------
    ''' <summary>
    '''  Adjusts line sizes
    ''' </summary>
    ''' <param name="Prop"></param>
    ''' 
    '''--------------------------------------------------------------------------------
    Private Sub AdjustLineSizes(ByVal Prop As BusinessProperty)

      Try

        m_IgnorePropertyChange = True
        ' When the edit is X2 or Y2, that property already holds the new value, so the direction
        ' check below sees the line's new shape.
        Dim _X1 As Decimal = Properties("X1").Value
        Dim _X2 As Decimal = Properties("X2").Value
        Dim _Y1 As Decimal = Properties("Y1").Value
        Dim _Y2 As Decimal = Properties("Y2").Value

        Select Case Prop.Name
          Case "X2", "Y2"
            If Prop.Name = "X2" Then m_Control.X2 = AssertInch(CSng(Prop.Value)) Else m_Control.Y2 = AssertInch(CSng(Prop.Value))
            Dim _CanResize As Boolean = (_X1 <> _X2) AndAlso (_Y1 <> _Y2)
            If _CanResize Then
              Properties("Size.Width").ManagedValue = Nothing
              Properties("Size.Height").ManagedValue = Nothing
            Else
              ' A line that is now vertical or horizontal keeps its LineWeight, which its cross
              ' Size then shows.
              If _X1 = _X2 Then
                Properties("Size.Width").ManagedValue = CDec(Properties("LineWeight").Value)
                Properties("Size.Height").ManagedValue = _Y2 - _Y1
              ElseIf _Y1 = _Y2 Then
                Properties("Size.Height").ManagedValue = CDec(Properties("LineWeight").Value)
                Properties("Size.Width").ManagedValue = _X2 - _X1
              End If
            End If
            Properties("Size.Width").ReadOnly = _CanResize
            Properties("Size.Height").ReadOnly = _CanResize

          ' For a vertical line, the cross width is the weight, so a new width becomes LineWeight.
          ' For a horizontal line, the width sets the length measured from X1: with X1 = 1 and a
          ' width of 2.5, X2 becomes 3.5. A diagonal line changes nothing here.
          Case "Size.Width"
            Dim _Width As Single = AssertInch(CSng(Prop.Value))
            If _X1 = _X2 Then
              Properties("LineWeight").ManagedValue = CDec(Prop.Value)
              m_Control.LineWeight = _Width
            ElseIf _Y1 = _Y2 Then
              m_Control.X2 = _Width + AssertInch(CSng(_X1))
              Properties("X2").ManagedValue = _X1 + CDec(Prop.Value)
            End If

          ' This mirrors the Size.Width case with the axes swapped: a vertical line's height moves
          ' Y2 to Y1 plus the height, and a horizontal line's height becomes its LineWeight.
          Case "Size.Height"
            Dim _Height As Single = AssertInch(CSng(Prop.Value))
            If _X1 = _X2 Then
              m_Control.Y2 = _Height + AssertInch(CSng(_Y1))
              Properties("Y2").ManagedValue = _Y1 + CDec(Prop.Value)
            ElseIf _Y1 = _Y2 Then
              Properties("LineWeight").ManagedValue = CDec(Prop.Value)
              m_Control.LineWeight = _Height
            End If
        End Select

      Finally
        m_IgnorePropertyChange = False
      End Try

    End Sub

#End Region

  End Class
End Namespace
