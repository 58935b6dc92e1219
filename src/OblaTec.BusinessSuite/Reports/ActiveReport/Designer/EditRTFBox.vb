Imports OblaTec.BW2Browser.BusinessObjects

Namespace Reports.ActiveReport.Designer
''' <summary>
''' Property editor for a report rich-text element, including the AsText setting that is kept
''' outside the element.
''' </summary>
Friend Class EditRTFBox
    Inherits EditBase

    ''' <summary>
    ''' The attached rich-text element; it stays Nothing until SetControl runs, and
    ''' OnPropertyChanged writes nothing while it is Nothing.
    ''' </summary>
    Dim m_Control As GrapeCity.ActiveReports.SectionReportModel.RichTextBox = Nothing

    ''' <summary>
    ''' Registers the editable properties by name, and SetControl and OnPropertyChanged look them up
    ''' by those same names.
    ''' </summary>
    Protected Overrides Sub OnCreate()
        MyBase.OnCreate()
        ' Colors and lines
        Me.Properties.Add("BackColor", BusinessProperty.BusinessPropertyDataTypeEnum.tColor, True)
        'CanGrow
        Me.Properties.Add("CanGrow", BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean, True)
        'CanShrink
        Me.Properties.Add("CanShrink", BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean, True)
        'Multiline
        Me.Properties.Add("MultiLine", BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean, True)
        'BulletIndent
        Me.Properties.Add("BulletIndent", BusinessProperty.BusinessPropertyDataTypeEnum.tDecimal, True)
        'MaxLength
        Me.Properties.Add("MaxLength", BusinessProperty.BusinessPropertyDataTypeEnum.tInteger, True)
        'AsText
        Me.Properties.Add("AsText", BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean, True)
        'AutomaticReplaceFields
        Me.Properties.Add("AutoReplaceFields", BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean, True)
        'Text
        Me.Properties.Add("Caption", BusinessProperty.BusinessPropertyDataTypeEnum.tString, True)
    End Sub

    Friend Overrides Sub SetControl(Control As Object)
        m_Type = Type.Control
        MyBase.SetControl(Control)
        Try
            ' Blocks OnPropertyChanged while loading, so the assignments below do not flow back
            ' into the element.
            m_IgnorePropertyChange = True
            ' If Control is not a RichTextBox, this cast throws, but Finally still clears the
            ' ignore flag.
            m_Control = CType(Control, GrapeCity.ActiveReports.SectionReportModel.RichTextBox)

            Properties.Item("BackColor").ManagedValue = m_Control.BackColor
            ' Layout
            'CanGrow, CanShrink
            Properties.Item("CanGrow").ManagedValue = m_Control.CanGrow
            Properties.Item("CanShrink").ManagedValue = m_Control.CanShrink
            Properties.Item("Multiline").ManagedValue = m_Control.Multiline
            Properties.Item("BulletIndent").ManagedValue = m_Control.BulletIndent
            Properties.Item("AutoReplaceFields").ManagedValue = m_Control.AutoReplaceFields
            ' AsText is not a property of the element, so it is read next from the designer's
            ' special settings, keyed by the element's name.
            Properties.Item("MaxLength").ManagedValue = m_Control.MaxLength

            ' Special settings
            Properties.Item("AsText").ManagedValue = CBool(m_Designer.m_SpecialSettings.GetAdditionalPropertyValue(m_Control.Name, "AsText"))

            ' Data
            Properties.Item("Caption").ManagedValue = Replace(m_Control.Text, vbCr, "")
        Finally
            ' Clearing the flag here lets later user edits reach OnPropertyChanged and be written
            ' to the element.
            m_IgnorePropertyChange = False
        End Try
    End Sub

    Protected Overrides Sub OnPropertyChanged(sender As BusinessProperty, OldValue As Object)
        If Not m_IgnorePropertyChange Then
            If m_Control IsNot Nothing Then
                Select Case sender.Name
                    Case "BackColor" : m_Control.BackColor = sender.Value
                    Case "CanGrow" : m_Control.CanGrow = sender.Value
                    Case "CanShrink" : m_Control.CanShrink = sender.Value
                    Case "MultiLine" : m_Control.Multiline = sender.Value
                    Case "MaxLength" : m_Control.MaxLength = sender.Value
                    ' BulletIndent is registered as tDecimal, and CDec converts the stored value
                    ' to Decimal before it is assigned.
                    Case "BulletIndent" : m_Control.BulletIndent = CDec(sender.Value)
                    Case "AutoReplaceFields" : m_Control.AutoReplaceFields = sender.Value
                    ' SetControl loaded the caption with every vbCr removed, so text written back
                    ' has no carriage returns; "a" & vbCrLf & "b" returns as "a" & vbLf & "b".
                    Case "Caption" : m_Control.Text = sender.Value
                    ' AsText goes to the designer's special settings under the element's name.
                    ' CInt turns True into -1 and False into 0, and SetControl's CBool reads -1
                    ' back as True.
                    Case "AsText" : m_Designer.m_SpecialSettings.SetAdditionalPropertyValue(Designer.ReportType.RTFBox, m_Control.Name, sender, CInt(sender.Value))
                End Select
                ' The base handler runs after the element has been updated, and only for edits
                ' made after loading while an element is attached.
                MyBase.OnPropertyChanged(sender, OldValue)
            End If
        End If
    End Sub

    Protected Overrides Sub OnLayout()
        MyBase.OnLayout()
        ' After the base layout, the Caption property's editor control is configured.
        Me.ConfigureCaptionControl("Caption")
    End Sub

End Class
End Namespace
