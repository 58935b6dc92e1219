' Exposes the settings of a report OLE object control as editable properties in the report
' designer. OnCreate declares the properties, including a SizeMode pick list. SetControl then
' copies the control's current values into them while the change handler is muted.
' OnPropertyChanged writes each later edit back to the control and then passes it to the base
' class. Edits made before SetControl has supplied a control are dropped.
Imports OblaTec.BW2Browser.BusinessObjects
Imports GrapeCity.ActiveReports.SectionReportModel

Namespace Reports.ActiveReport.Designer

  Friend Class EditOleObject
    Inherits EditBase

    ''' <summary>
    ''' Stays Nothing until SetControl runs, and OnPropertyChanged ignores every edit while it is
    ''' unset.
    ''' </summary>
    Private m_Control As OleObject = Nothing

    Protected Overrides Sub OnCreate()
      MyBase.OnCreate()
      Properties.Add("BackColor", BusinessProperty.BusinessPropertyDataTypeEnum.tColor, True, BW2Browser.Infos.PropertyInfo.ContentType.ctNormal)
      AddAlignment()
      Properties.Add("Class", BusinessProperty.BusinessPropertyDataTypeEnum.tString)
      Properties.Add("Hyperlink", BusinessProperty.BusinessPropertyDataTypeEnum.tString)
      Properties.Add("SizeMode", BusinessProperty.BusinessPropertyDataTypeEnum.tInteger)

      ' The pick list pairs each SizeModes value with its display text. Item 0 (Clip) starts
      ' selected, so the new property begins on a valid choice.
      Dim NewItems As BW2Browser.Tools.ListItems = _
      New BW2Browser.Tools.ListItems(True)
      NewItems.Add(SizeModes.Clip, "Clip")
      NewItems.Add(SizeModes.Stretch, "Stretch")
      NewItems.Add(SizeModes.Zoom, "Zoom")

      NewItems.Item(0).Selected = True
      Properties("SizeMode").ListItems = NewItems
    End Sub

    Protected Overrides Sub OnControlEvent(ByVal sender As BW2Browser.Forms.Control, ByVal e As BW2Browser.Forms.ControlEventArg)
      If Not e.Name = "Click" Then Exit Sub

      Select Case sender.Name
        Case "ButtonEditOLEObject"
      End Select

    End Sub

    Friend Overrides Sub SetControl(ByVal Control As Object)
      m_Type = Type.Control

      MyBase.SetControl(Control)

      Try
        ' With the flag set, the assignments below are not pushed back to the control through
        ' OnPropertyChanged. Finally clears the flag even if one of them throws.
        m_IgnorePropertyChange = True
        m_Control = Control

        Properties("BackColor").ManagedValue = m_Control.BackColor
        ' Enum settings are stored as integers here and converted back with CType in
        ' OnPropertyChanged.
        Properties("Alignment").ManagedValue = CInt(m_Control.PictureAlignment)
        Properties("Class").ManagedValue = m_Control.Class
        Properties("Hyperlink").ManagedValue = m_Control.HyperLink
        Properties("SizeMode").ManagedValue = CInt(m_Control.SizeMode)
      Finally
        m_IgnorePropertyChange = False
      End Try

    End Sub

    Protected Overrides Sub OnPropertyChanged(ByVal sender As BW2Browser.BusinessObjects.BusinessProperty, ByVal OldValue As Object)
      If m_IgnorePropertyChange Then Exit Sub
      If m_Control Is Nothing Then Exit Sub

      Select Case sender.Name
        Case "BackColor"
          m_Control.BackColor = DirectCast(sender.Value, System.Drawing.Color)
        Case "Alignment"
          m_Control.PictureAlignment = CType(sender.Value, PictureAlignment)
        Case "Class"
          m_Control.Class = CStr(sender.Value)
        Case "Hyperlink"
          m_Control.HyperLink = CStr(sender.Value)
        Case "SizeMode"
          m_Control.SizeMode = CType(sender.Value, SizeModes)
      End Select

      MyBase.OnPropertyChanged(sender, OldValue)

    End Sub

  End Class

End Namespace
