' Maps a report group header section onto the designer's property list and writes edits back,
' following the same pattern as the group footer editor but with more settings. OnCreate builds
' the properties, including the group data field properties and two enum pick lists. SetControl
' binds a GroupHeader and fills the list from the section and from the designer's special
' settings. OnPropertyChanged sends each edit to the section or to those settings. Loading runs
' with m_IgnorePropertyChange raised so the list does not echo values back, and no edit is applied
' before a control is bound.
#Region "Imports "

Imports OblaTec.BW2Browser.Tools
Imports OblaTec.BW2Browser.Infos
Imports OblaTec.BW2Browser.BusinessObjects
Imports GrapeCity.ActiveReports.SectionReportModel


#End Region

Namespace Reports.ActiveReport.Designer

    Friend Class EditGroupHeader : Inherits EditBase

        ''' <summary>
        ''' The section being edited stays Nothing until SetControl runs; OnPropertyChanged checks
        ''' it before applying any edit.
        ''' </summary>
        Private m_Control As GroupHeader = Nothing

        Protected Overrides Sub OnCreate()
            MyBase.OnCreate()
            AddPageBreakSetting()
            AddColumnBreakSetting()
            ' Registers the group data field properties under the "Group" prefix. SetControl and
            ' OnPropertyChanged address them through the same prefix, so all three must stay in
            ' step.
            AddDataProperties("Group")
            ' SortDirectionDownward is not a GroupHeader property; like the GenFields entries it
            ' is stored only in the special settings for this section.
            Properties.Add("SortDirectionDownward", BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean, True, PropertyInfo.ContentType.ctNormal, 0)
            Properties.Add("KeepTogether", BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean, True, PropertyInfo.ContentType.ctNormal, 0)
            Properties.Add("ColumnLayout", BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean, True, PropertyInfo.ContentType.ctNormal, 0)
            Properties.Add("UnderlayNext", BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean, True, PropertyInfo.ContentType.ctNormal, 0)

            Properties.Add("GenFieldsFormatStyle", BusinessProperty.BusinessPropertyDataTypeEnum.tString, True, PropertyInfo.ContentType.ctNormal, 0)
            Properties.Add("GenFieldsLHalfLeft", BusinessProperty.BusinessPropertyDataTypeEnum.tInteger, True, PropertyInfo.ContentType.ctNormal, 0)
            Properties.Add("GenFieldsLHalfXML", BusinessProperty.BusinessPropertyDataTypeEnum.tString, True, PropertyInfo.ContentType.ctNormal, 0)
            Properties.Add("GenFieldsRHalfLeft", BusinessProperty.BusinessPropertyDataTypeEnum.tInteger, True, PropertyInfo.ContentType.ctNormal, 0)
            Properties.Add("GenFieldsRHalfXML", BusinessProperty.BusinessPropertyDataTypeEnum.tString, True, PropertyInfo.ContentType.ctNormal, 0)


            'RepeatStyle
            Properties.Add("RepeatStyle", BusinessProperty.BusinessPropertyDataTypeEnum.tInteger, True, PropertyInfo.ContentType.ctNormal, 0)
            ' The keys are the RepeatStyle enum values, which is what SetControl stores after CInt
            ' and what OnPropertyChanged assigns back. None is shown as an empty entry and
            ' preselected, so an unset section reads as no repeat.
            Dim repeatStyleItems As New ListItems(True)
            repeatStyleItems.Add(RepeatStyle.None, "")
            repeatStyleItems.Add(RepeatStyle.OnPage, "OnPage")
            repeatStyleItems.Add(RepeatStyle.OnColumn, "OnColumn")
            repeatStyleItems.Add(RepeatStyle.All, "All")
            repeatStyleItems.Add(RepeatStyle.OnPageIncludeNoDetail, "OnPageIncludeNoDetail")
            repeatStyleItems.Item(RepeatStyle.None).Selected = True
            Properties("RepeatStyle").ListItems = repeatStyleItems

            Properties.Add("GroupKeepTogether", BusinessProperty.BusinessPropertyDataTypeEnum.tInteger, True, PropertyInfo.ContentType.ctNormal, 0)
            ' Same scheme for GroupKeepTogether: the None key is shown blank and preselected,
            ' followed by FirstDetail and All.
            Dim groupKeepTogetherItems As New ListItems(True)
            groupKeepTogetherItems.Add(GroupKeepTogether.None, "")
            groupKeepTogetherItems.Add(GroupKeepTogether.FirstDetail, "FirstDetail")
            groupKeepTogetherItems.Add(GroupKeepTogether.All, "All")
            groupKeepTogetherItems.Item(GroupKeepTogether.None).Selected = True
            Properties("GroupKeepTogether").ListItems = groupKeepTogetherItems


        End Sub

        Friend Overrides Sub SetControl(ByVal Control As Object)
            m_Type = Type.Section
            MyBase.SetControl(Control)
            Try
                m_IgnorePropertyChange = True
                m_Control = Control
                Properties("NewPage").ManagedValue = CInt(m_Control.NewPage)
                Properties("NewColumn").ManagedValue = CInt(m_Control.NewColumn)
                ' If the section's stored DataField cannot be turned into the group data
                ' properties, SetDataProperties throws ReportException. The catch then clears
                ' DataField on the section itself, so loading a header can change the report.
                Try
                    SetDataProperties("Group", m_Control.DataField)
                Catch ex As ReportException
                    m_Control.DataField = ""
                End Try
                GetDataField("Group", True) 'Set the text representation of the property
                ' Sort direction is read by section name from the special settings, since the
                ' GroupHeader carries no such value.
                Properties("SortDirectionDownward").ManagedValue = m_Designer.m_SpecialSettings.GetAdditionalPropertyValue(m_Control.Name, "SortDirectionDownward")
                Properties("KeepTogether").ManagedValue = m_Control.KeepTogether
                ' Enum values from the section are stored as Integer so they match the keys of the
                ' GroupKeepTogether and RepeatStyle lists built in OnCreate.
                Properties("GroupKeepTogether").ManagedValue = CInt(m_Control.GroupKeepTogether)
                Properties("UnderlayNext").ManagedValue = m_Control.UnderlayNext
                Properties("ColumnLayout").ManagedValue = m_Control.ColumnLayout
                Properties("RepeatStyle").ManagedValue = CInt(m_Control.RepeatStyle)

                ' The designer's style classes form a strict list. An empty stored value falls
                ' back to the default generic field format style.
                With Properties("GenFieldsFormatStyle")
                    If m_Designer IsNot Nothing Then
                        .ListItems = m_Designer.GetStyleClasses
                        .ListStrict = True
                    End If
                    .Value = m_Designer.m_SpecialSettings.GetAdditionalPropertyValue(m_Control.Name, "GenFieldsFormatStyle")
                    If .Value = "" Then
                        .Value = Reports.ReportBase.ARSections.ARSection.DefaultGenericFieldFormatStyle
                    End If
                End With
                ' Positions and XML for the two generic field halves exist only in the special
                ' settings and are read by section name.
                Properties("GenFieldsLHalfLeft").ManagedValue = m_Designer.m_SpecialSettings.GetAdditionalPropertyValue(m_Control.Name, "GenFieldsLHalfLeft")
                Properties("GenFieldsLHalfXML").ManagedValue = m_Designer.m_SpecialSettings.GetAdditionalPropertyValue(m_Control.Name, "GenFieldsLHalfXML")
                Properties("GenFieldsRHalfLeft").ManagedValue = m_Designer.m_SpecialSettings.GetAdditionalPropertyValue(m_Control.Name, "GenFieldsRHalfLeft")
                Properties("GenFieldsRHalfXML").ManagedValue = m_Designer.m_SpecialSettings.GetAdditionalPropertyValue(m_Control.Name, "GenFieldsRHalfXML")
            Finally
                m_IgnorePropertyChange = False
            End Try

        End Sub

        ''' <summary>
        ''' Applies one edited property. Section flags and enums go to the GroupHeader, while
        ''' SortDirectionDownward and the GenFields values go to the special settings under the
        ''' section name. Every edit, listed or not, then reaches the base handler.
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
                Case "UnderlayNext"
                    m_Control.UnderlayNext = sender.Value
                Case "GroupKeepTogether"
                    ' The integer list key held by the property is assigned back to the enum-typed
                    ' property on the section.
                    m_Control.GroupKeepTogether = sender.Value
                Case "NewColumn"
                    m_Control.NewColumn = sender.Value
                Case "RepeatStyle"
                    m_Control.RepeatStyle = sender.Value
                Case "GroupPropertyName"
                    ' A change of the group field name rebuilds the section's DataField from the
                    ' "Group" data properties through GetDataField.
                    m_Control.DataField = GetDataField("Group", True)
                Case "SortDirectionDownward"
                    ' Stored by section name, so renaming the section would detach it from values
                    ' saved under the old name.
                    m_Designer.m_SpecialSettings.SetAdditionalPropertyValue(Designer.ReportType.GroupHeader, m_Control.Name, sender, sender.Value)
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
