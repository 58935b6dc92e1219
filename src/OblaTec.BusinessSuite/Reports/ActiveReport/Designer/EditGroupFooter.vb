' Maps the settings of a report group footer section onto the report designer's editable property
' list and writes later edits back. OnCreate registers the properties. SetControl binds a
' GroupFooter and fills the list from the section and from the designer's special settings.
' OnPropertyChanged then sends each edit either to the section or to those settings. While
' SetControl loads values it raises m_IgnorePropertyChange, so filling the list does not echo
' values back, and no edit is applied before a control has been bound.
#Region "Imports "

Imports OblaTec.BW2Browser.Tools
Imports OblaTec.BW2Browser.Infos
Imports OblaTec.BW2Browser.BusinessObjects
Imports GrapeCity.ActiveReports.SectionReportModel

#End Region

Namespace Reports.ActiveReport.Designer

    Friend Class EditGroupFooter : Inherits EditBase

        ''' <summary>
        ''' The section being edited stays Nothing until SetControl runs; OnPropertyChanged checks
        ''' it before writing anything.
        ''' </summary>
        Private m_Control As GroupFooter = Nothing

        ''' <summary>
        ''' NewPage and NewColumn come from the two base helpers. The five GenFields entries have no
        ''' counterpart on the GroupFooter object and live only in the designer's special settings,
        ''' keyed by section name.
        ''' </summary>
        Protected Overrides Sub OnCreate()
            MyBase.OnCreate()
            AddPageBreakSetting()
            AddColumnBreakSetting()
            Properties.Add("KeepTogether", BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean, True, PropertyInfo.ContentType.ctNormal, 0)
            Properties.Add("ColumnLayout", BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean, True, PropertyInfo.ContentType.ctNormal, 0)
            Properties.Add("PrintAtBottom", BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean, True, PropertyInfo.ContentType.ctNormal, 0)

            Properties.Add("GenFieldsFormatStyle", BusinessProperty.BusinessPropertyDataTypeEnum.tString, True, PropertyInfo.ContentType.ctNormal, 0)
            Properties.Add("GenFieldsLHalfLeft", BusinessProperty.BusinessPropertyDataTypeEnum.tInteger, True, PropertyInfo.ContentType.ctNormal, 0)
            Properties.Add("GenFieldsLHalfXML", BusinessProperty.BusinessPropertyDataTypeEnum.tString, True, PropertyInfo.ContentType.ctNormal, 0)
            Properties.Add("GenFieldsRHalfLeft", BusinessProperty.BusinessPropertyDataTypeEnum.tInteger, True, PropertyInfo.ContentType.ctNormal, 0)
            Properties.Add("GenFieldsRHalfXML", BusinessProperty.BusinessPropertyDataTypeEnum.tString, True, PropertyInfo.ContentType.ctNormal, 0)


        End Sub

        ''' <summary>
        ''' Binds a GroupFooter and copies its current values, plus the values stored for it in the
        ''' special settings, into the property list.
        ''' </summary>
        Friend Overrides Sub SetControl(ByVal Control As Object)
            m_Type = Type.Section
            MyBase.SetControl(Control)
            Try
                ' Without this flag each assignment below would fire OnPropertyChanged and be
                ' written straight back to the section and settings. The Finally block clears the
                ' flag even if a lookup throws.
                m_IgnorePropertyChange = True
                m_Control = Control
                ' NewPage and NewColumn are enum values on the section and are converted to
                ' Integer before they are stored in the property.
                Properties("NewPage").ManagedValue = CInt(m_Control.NewPage)
                Properties("KeepTogether").ManagedValue = m_Control.KeepTogether
                Properties("ColumnLayout").ManagedValue = m_Control.ColumnLayout
                Properties("PrintAtBottom").ManagedValue = m_Control.PrintAtBottom
                Properties("NewColumn").ManagedValue = CInt(m_Control.NewColumn)

                ' The style list comes from the designer's style classes and is strict, so only
                ' listed names are accepted. If nothing is stored for this section, the empty
                ' string is replaced by the default generic field format style.
                With Properties("GenFieldsFormatStyle")
                    If m_Designer IsNot Nothing Then
                        .ListItems = m_Designer.GetStyleClasses
                        .ListStrict = True
                    End If
                    .Value = m_Designer.m_SpecialSettings.GetAdditionalPropertyValue(m_Control.Name, "GenFieldsFormatStyle")
                    If .Value = "" Then
                        .ManagedValue = Reports.ReportBase.ARSections.ARSection.DefaultGenericFieldFormatStyle
                    End If
                End With
                ' The two position values and two XML values are looked up in the special settings
                ' by section name; the GroupFooter itself holds none of them.
                Properties("GenFieldsLHalfLeft").ManagedValue = m_Designer.m_SpecialSettings.GetAdditionalPropertyValue(m_Control.Name, "GenFieldsLHalfLeft")
                Properties("GenFieldsLHalfXML").ManagedValue = m_Designer.m_SpecialSettings.GetAdditionalPropertyValue(m_Control.Name, "GenFieldsLHalfXML")
                Properties("GenFieldsRHalfLeft").ManagedValue = m_Designer.m_SpecialSettings.GetAdditionalPropertyValue(m_Control.Name, "GenFieldsRHalfLeft")
                Properties("GenFieldsRHalfXML").ManagedValue = m_Designer.m_SpecialSettings.GetAdditionalPropertyValue(m_Control.Name, "GenFieldsRHalfXML")
            Finally
                m_IgnorePropertyChange = False
            End Try

        End Sub

        ''' <summary>
        ''' Applies one edited property. Section flags are assigned directly on the GroupFooter, and
        ''' GenFields values are stored in the special settings under the section name. The base
        ''' handler runs after every case, including names not listed here.
        ''' </summary>
        Protected Overrides Sub OnPropertyChanged(ByVal sender As OblaTec.BW2Browser.BusinessObjects.BusinessProperty, ByVal OldValue As Object)
            If m_IgnorePropertyChange Then Exit Sub
            If m_Control Is Nothing Then Exit Sub
            Select Case sender.Name
                Case "NewPage"
                    m_Control.NewPage = sender.Value
                Case "KeepTogether"
                    m_Control.KeepTogether = sender.Value
                Case "ColumnLayout"
                    m_Control.ColumnLayout = sender.Value
                Case "PrintAtBottom"
                    m_Control.PrintAtBottom = sender.Value
                Case "NewColumn"
                    m_Control.NewColumn = sender.Value
                Case "GenFieldsFormatStyle"
                    m_Designer.m_SpecialSettings.SetAdditionalPropertyValue(Designer.ReportType.GroupHeader, m_Control.Name, sender, sender.Value)
                Case "GenFieldsLHalfLeft"
                    m_Designer.m_SpecialSettings.SetAdditionalPropertyValue(Designer.ReportType.GroupHeader, m_Control.Name, sender, sender.Value)
                Case "GenFieldsLHalfXML"
                    m_Designer.m_SpecialSettings.SetAdditionalPropertyValue(Designer.ReportType.GroupHeader, m_Control.Name, sender, sender.Value)
                Case "GenFieldsRHalfLeft"
                    m_Designer.m_SpecialSettings.SetAdditionalPropertyValue(Designer.ReportType.GroupHeader, m_Control.Name, sender, sender.Value)
                Case "GenFieldsRHalfXML"
                    m_Designer.m_SpecialSettings.SetAdditionalPropertyValue(Designer.ReportType.GroupHeader, m_Control.Name, sender, sender.Value)
            End Select
            MyBase.OnPropertyChanged(sender, OldValue)
        End Sub

    End Class

End Namespace
