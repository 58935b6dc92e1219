' Edits an ActiveReports label in the report designer by mirroring its text, layout, font, padding
' and style settings as editable properties. SetControl loads the label's values with change
' handling suppressed and sets which properties are read-only. OnPropertyChanged writes each edit
' back to the label and keeps dependent properties consistent: TextJustify follows Alignment, and
' WordWrap follows MultiLine. When the designer does not allow custom styles, the colour,
' alignment and current-style properties are locked.
Imports GrapeCity.ActiveReports
Imports GrapeCity.ActiveReports.Design
Imports System.Drawing
Imports OblaTec.BW2Browser
Imports OblaTec.BW2Browser.BusinessObjects

Namespace Reports.ActiveReport.Designer
    Friend Class EditLabel
        Inherits EditBase

        ''' <summary>
        ''' Typed reference to the label being edited. It stays Nothing until SetControl runs, so
        ''' earlier edits are ignored.
        ''' </summary>
        Private m_Control As SectionReportModel.Label = Nothing

        Protected Overrides Sub OnCreate()
            MyBase.OnCreate()

            ' The helper calls add groups of related properties. Their names (Alignment, Padding*,
            ' Font*, TextJustify) are handled again in SetControl and OnPropertyChanged.
            AddAlignment()
            AddVerticalAlignment()
            AddPadding()
            AddFontProperties()
            AddAlignmentJustifyDetails()

            Properties.Add("BackColor", BusinessProperty.BusinessPropertyDataTypeEnum.tColor, True, Infos.PropertyInfo.ContentType.ctNormal)
            Properties.Add("CharacterSpacing", BusinessProperty.BusinessPropertyDataTypeEnum.tInteger, True, Infos.PropertyInfo.ContentType.ctNormal)
            Properties.Add("LineSpacing", BusinessProperty.BusinessPropertyDataTypeEnum.tInteger, True, Infos.PropertyInfo.ContentType.ctNormal)
            Properties.Add("Angle", BusinessProperty.BusinessPropertyDataTypeEnum.tInteger, True, Infos.PropertyInfo.ContentType.ctNormal)
            Properties.Add("MultiLine", BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean, True, Infos.PropertyInfo.ContentType.ctNormal)
            Properties.Add("WordWrap", BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean, True, Infos.PropertyInfo.ContentType.ctNormal)
            Properties.Add("Caption", BusinessProperty.BusinessPropertyDataTypeEnum.tString, True, Infos.PropertyInfo.ContentType.ctNormal)
            Properties.Add("DefaultStyle", BusinessProperty.BusinessPropertyDataTypeEnum.tString, True, Infos.PropertyInfo.ContentType.ctNormal)
            Properties.Add("CurrentStyle", BusinessProperty.BusinessPropertyDataTypeEnum.tString, True, Infos.PropertyInfo.ContentType.ctNormal)
            Properties.Add("Hyperlink", BusinessProperty.BusinessPropertyDataTypeEnum.tString, True, Infos.PropertyInfo.ContentType.ctNormal)
        End Sub

        Friend Overrides Sub SetControl(Control As Object)
            m_Type = Type.Control

            MyBase.SetControl(Control)

            Try
                m_IgnorePropertyChange = True

                ' DirectCast throws if the object is not a Label. The Finally still clears the
                ' suppression flag.
                m_Control = DirectCast(Control, SectionReportModel.Label)

                Properties("BackColor").ManagedValue = m_Control.BackColor
                ' Style-related properties become read-only whenever the designer does not allow
                ' custom styles.
                Properties("BackColor").ReadOnly = Not m_Designer.CustomStylesAllowed

                Properties("Alignment").ManagedValue = CInt(m_Control.Alignment)
                Properties("Alignment").ReadOnly = Not m_Designer.CustomStylesAllowed

                Properties("VerticalAlignment").ManagedValue = CInt(m_Control.VerticalAlignment)
                Properties("VerticalAlignment").ReadOnly = Not m_Designer.CustomStylesAllowed

                With Properties("TextJustify")
                    .ManagedValue = CInt(m_Control.TextJustify)
                    ' TextJustify can be edited only while Alignment equals 3. OnPropertyChanged
                    ' recomputes this each time Alignment changes.
                    .ReadOnly = (m_Control.Alignment <> 3)
                End With

                SetPaddingProperties(m_Control.Padding)
                SetFontProperties(m_Control.Font, m_Control.ForeColor, Not m_Designer.CustomStylesAllowed)

                Properties("CharacterSpacing").ManagedValue = m_Control.CharacterSpacing
                Properties("LineSpacing").ManagedValue = m_Control.LineSpacing
                ' The label stores the angle in tenths, and the property shows whole units. For
                ' example, 450 displays as 45, and CInt's rounding to even turns 455 (45.5) into
                ' 46.
                Properties("Angle").ManagedValue = CInt(m_Control.Angle / 10)

                Properties("MultiLine").ManagedValue = m_Control.MultiLine
                ' WordWrap can be changed only when MultiLine is on. Otherwise it shows False
                ' whatever the label holds.
                Properties("WordWrap").ReadOnly = Not m_Control.MultiLine
                If m_Control.MultiLine Then
                    Properties("WordWrap").ManagedValue = m_Control.WordWrap
                Else
                    Properties("WordWrap").ManagedValue = (False)
                End If

                Properties("Caption").ManagedValue = m_Control.Text

                ' The style list comes from the designer when one is attached. The selected value
                ' is the label's class name.
                If m_Designer IsNot Nothing Then Properties("DefaultStyle").ListItems = m_Designer.GetStyleClasses
                Properties("DefaultStyle").ManagedValue = m_Control.ClassName

                Properties("CurrentStyle").ManagedValue = m_Control.Style
                Properties("CurrentStyle").ReadOnly = Not m_Designer.CustomStylesAllowed

                Properties("Hyperlink").ManagedValue = m_Control.HyperLink
            Finally
                m_IgnorePropertyChange = False
            End Try
        End Sub

        Protected Overrides Sub OnPropertyChanged(sender As BusinessProperty, OldValue As Object)
            If m_IgnorePropertyChange Then Exit Sub
            If m_Control Is Nothing Then Exit Sub

            Select Case sender.Name
                Case "Alignment"
                    ' The integer is narrowed to Byte, so a value outside 0 to 255 makes the
                    ' conversion throw.
                    m_Control.Alignment = CByte(CInt(sender.Value))
                    Properties("TextJustify").ReadOnly = (m_Control.Alignment <> 3)
                Case "VerticalAlignment" : m_Control.VerticalAlignment = CByte(CInt(sender.Value))

                ' Any single padding field rebuilds the label's whole padding through SetPadding.
                ' Font edits are handled the same way through SetFont.
                Case "PaddingAll", "PaddingLeft", "PaddingTop", "PaddingRight", "PaddingBottom"
                    SetPadding(m_Control)

                Case "BackColor" : m_Control.BackColor = CType(sender.Value, Color)
                Case "FontColor" : m_Control.ForeColor = CType(sender.Value, Color)
                Case "FontName", "FontSize", "FontBold", "FontItalic", "FontUnderline", "FontStrikeout" : SetFont(m_Control)

                Case "CharacterSpacing" : m_Control.CharacterSpacing = CInt(sender.Value)
                Case "LineSpacing" : m_Control.LineSpacing = CInt(sender.Value)
                Case "TextJustify" : m_Control.TextJustify = CByte(CInt(sender.Value))
                ' Converts back from whole units to tenths, so an entry of 90 stores 900.
                Case "Angle" : m_Control.Angle = CInt(sender.Value) * 10

                Case "MultiLine"
                    m_Control.MultiLine = CBool(sender.Value)
                    ' Turning MultiLine on unlocks WordWrap. Turning it off forces WordWrap to
                    ' False on both the property and the label and locks it again.
                    Properties("WordWrap").ReadOnly = False
                    If Not m_Control.MultiLine Then Properties("WordWrap").ManagedValue = False : m_Control.WordWrap = False : Properties("WordWrap").ReadOnly = True
                Case "WordWrap" : m_Control.WordWrap = CBool(sender.Value)

                Case "Caption" : m_Control.Text = CStr(sender.Value)

                Case "DefaultStyle"
                    m_Control.ClassName = CStr(sender.Value)
                    ' After the class name is stored, the designer is asked to apply that style.
                    If m_Designer IsNot Nothing Then m_Designer.ApplyStyle(m_Control.ClassName)
                Case "CurrentStyle" : m_Control.Style = CStr(sender.Value)

                Case "Hyperlink" : m_Control.HyperLink = CStr(sender.Value)
            End Select

            MyBase.OnPropertyChanged(sender, OldValue)
        End Sub

        Protected Overrides Sub OnLayout()
            MyBase.OnLayout()

            ' Runs after the base layout so the Caption editor is configured on top of it.
            ConfigureCaptionControl("Caption")
        End Sub
    End Class
End Namespace
