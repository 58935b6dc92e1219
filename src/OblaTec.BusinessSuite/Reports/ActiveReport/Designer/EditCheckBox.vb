' Exposes an ActiveReports section-report CheckBox as a set of editable designer properties.
' OnCreate declares the properties; SetControl binds a checkbox and copies its current values into
' them; OnPropertyChanged writes each later edit back to the bound control. While SetControl is
' loading, m_IgnorePropertyChange is raised so those loading writes do not flow back into the
' control. SetControl relies on the properties already added by OnCreate.
Imports OblaTec.BW2Browser.BusinessObjects

Namespace Reports.ActiveReport.Designer
Friend Class EditCheckBox
    Inherits EditBase
    ''' <summary>
    ''' Stays Nothing until SetControl runs, and OnPropertyChanged ignores edits until then.
    ''' </summary>
    Dim m_Control As GrapeCity.ActiveReports.SectionReportModel.CheckBox = Nothing

    Protected Overrides Sub OnCreate()
        MyBase.OnCreate()
        Me.AddFontProperties()
        Me.AddPadding()
        Me.Properties.Add("BackColor", BusinessProperty.BusinessPropertyDataTypeEnum.tColor, True)
        Me.Properties.Add("Checked", BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean, True)
        Me.Properties.Add("WordWrap", BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean, True)
        Me.Properties.Add("CheckAlignment", BusinessProperty.BusinessPropertyDataTypeEnum.tInteger, True)
        Dim list As New BW2Browser.Tools.ListItems(True)
        list.Add(1, "TopLeft")
        list.Add(2, "TopCenter")
        list.Add(4, "TopRight")
        list.Add(16, "MiddleLeft")
        list.Add(32, "MiddleCenter")
        list.Add(64, "MiddleRight")
        list.Add(256, "BottomLeft")
        list.Add(512, "BottomCenter")
        list.Add(1024, "BottomRight")
        ' TopLeft is preselected as the default alignment.
        list(0).Selected = True
        Me.Properties.Item("CheckAlignment").ListItems = list
        Me.Properties.Add("Caption", BusinessProperty.BusinessPropertyDataTypeEnum.tString, True)
        Me.Properties.Add("DefaultStyle", BusinessProperty.BusinessPropertyDataTypeEnum.tString, True)
        Properties.Add("CurrentStyle", BusinessProperty.BusinessPropertyDataTypeEnum.tString, True)
    End Sub

    Friend Overrides Sub SetControl(Control As Object)
        m_Type = Type.Control
        MyBase.SetControl(Control)
        Try
            ' The Finally block clears this flag even if the cast below fails, so later edits are
            ' not silently dropped.
            m_IgnorePropertyChange = True
            m_Control = CType(Control, GrapeCity.ActiveReports.SectionReportModel.CheckBox)
            ' Actual property values      
            Properties.Item("BackColor").ManagedValue = m_Control.BackColor
            ' When the designer disallows custom styles, the back colour, font and CurrentStyle
            ' values are shown but cannot be edited.
            Properties.Item("BackColor").ReadOnly = (Not m_Designer.CustomStylesAllowed)
            Properties.Item("CheckAlignment").ManagedValue = CType(m_Control.CheckAlignment, Integer)
            Me.SetPaddingProperties(m_Control.Padding)
            SetFontProperties(m_Control.Font, m_Control.ForeColor, Not m_Designer.CustomStylesAllowed)
            Properties.Item("Checked").ManagedValue = m_Control.Checked
            Properties.Item("WordWrap").ManagedValue = m_Control.WordWrap
            Properties.Item("Caption").ManagedValue = m_Control.Text
            ' The style-class choices are only filled when a designer is present, but the class
            ' name is still loaded.
            If m_Designer IsNot Nothing Then
                Properties.Item("DefaultStyle").ListItems = m_Designer.GetStyleClasses
            End If
            Properties.Item("DefaultStyle").ManagedValue = m_Control.ClassName
            Properties.Item("CurrentStyle").ManagedValue = m_Control.Style
            Properties.Item("CurrentStyle").ReadOnly = (Not m_Designer.CustomStylesAllowed)
        Finally
            m_IgnorePropertyChange = False
        End Try
    End Sub

    Protected Overrides Sub OnPropertyChanged(sender As BusinessProperty, OldValue As Object)
        If Not m_IgnorePropertyChange Then
            If m_Control IsNot Nothing Then
                Select Case sender.Name
                    Case "BackColor" : m_Control.BackColor = sender.Value
                    Case "CheckAlignment" : m_Control.CheckAlignment = CType(sender.Value, ContentAlignment)
                    ' Any single padding field rebuilds the control's whole padding through
                    ' SetPadding.
                    Case "PaddingAll", "PaddingLeft", "PaddingTop", "PaddingRight", "PaddingBottom" : SetPadding(m_Control)
                    Case "Checked" : m_Control.Checked = sender.Value
                    Case "WordWrap" : m_Control.WordWrap = sender.Value
                    ' Font is likewise rebuilt as a whole from all the font properties.
                    Case "FontName", "FontSize", "FontBold", "FontItalic", "FontUnderline", "FontStrikeout" : SetFont(m_Control)
                    Case "Caption" : m_Control.Text = sender.Value
                    ' Changing the class name also asks the designer to apply that style.
                    Case "DefaultStyle" : m_Control.ClassName = sender.Value : If m_Designer IsNot Nothing Then m_Designer.ApplyStyle(m_Control.ClassName)
                    Case "CurrentStyle" : m_Control.Style = sender.Value
                End Select
                ' The base handler runs only after the bound control has been updated, and is
                ' skipped while loading or while no control is bound.
                MyBase.OnPropertyChanged(sender, OldValue)
            End If
        End If
    End Sub

    Protected Overrides Sub OnLayout()
        MyBase.OnLayout()
        Me.ConfigureCaptionControl("Caption")
    End Sub

End Class
End Namespace
