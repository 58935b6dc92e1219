' Property-grid editors for the report designer. EditCommon edits one or more selected items at
' once, and the other classes each edit a single report header, report footer, page header or page
' footer section. Every editor follows the same cycle: SetControl copies values from the report
' objects into the Properties collection while m_IgnorePropertyChange is set, so those writes are
' not echoed back, and then clears the flag. After that, OnPropertyChanged writes the values the
' user edits back to the selection. Header and footer values go onto the section objects
' themselves. The page header and page footer extras are stored in the designer's
' m_SpecialSettings under the section's name.
Imports OblaTec.BW2Browser.SharedControls
Imports OblaTec.BW2Browser.Infos
Imports OblaTec.BW2Browser.BusinessObjects
Imports GrapeCity.ActiveReports.SectionReportModel
Imports System.ComponentModel

Namespace Reports.ActiveReport.Designer
    ''' <summary>
    ''' Edits several selected items as one. A value is shown and written back only when every
    ''' selected item agrees on it.
    ''' </summary>
    Friend Class EditCommon
        Inherits EditBase

        ''' <summary>
        ''' Holds the current selection of Section and ARControl items. It stays Nothing until
        ''' SetControl runs, and while it is Nothing, OnPropertyChanged does nothing.
        ''' </summary>
        Private m_Controls As ArrayList = Nothing

        ''' <summary>
        ''' Each m_Set flag starts True and is cleared by GetValue when a selected item differs from
        ''' the first one. A cleared flag leaves that property out of both display and write-back,
        ''' so items that differ keep their own values.
        ''' </summary>
        Private m_SetX As Boolean = True
        Private m_SetY As Boolean = True
        Private m_SetHeight As Boolean = True
        Private m_SetWidth As Boolean = True
        Private m_SetVisible As Boolean = True
        Private m_SetTag As Boolean = True
        Private m_SetCanGrow As Boolean = True
        Private m_SetCanShrink As Boolean = True
        Private m_SetBackColor As Boolean = True

        Friend Sub SetControl(ByVal Controls As ArrayList)
            m_Controls = Controls

            Dim Tag As String = ""
            Dim X As Single
            Dim Y As Single
            Dim Height As Single
            Dim Width As Single
            Dim Visible As Boolean
            Dim CanGrow As Boolean
            Dim CanShrink As Boolean
            Dim SectionBackColor As Color

            Try
                ' Raised while the Properties collection is filled from the selection, so that
                ' OnPropertyChanged does not push the values straight back. The Finally block
                ' clears it even if a read throws.
                m_IgnorePropertyChange = True

                ' Classifies the selection. All Section items give Type.Section, and a Section
                ' mixed with ARControl items in either order gives Type.Mixed. ARControls alone,
                ' or an empty list, leave Type.Control. HasSection only records that an item was
                ' already seen. For [ARControl, Section], the first item sets it, and the second
                ' finds FirstType still Control and switches to Mixed. Items of any other type are
                ' skipped.
                Dim HasSection As Boolean = False
                Dim FirstType As Type = Type.Control

                For I As Integer = 0 To m_Controls.Count - 1
                    If TypeOf m_Controls(I) Is Section Then
                        If HasSection AndAlso FirstType = Type.Control Then
                            FirstType = Type.Mixed
                            Exit For
                        Else
                            FirstType = Type.Section
                            HasSection = True
                        End If
                    ElseIf TypeOf m_Controls(I) Is ARControl Then
                        If HasSection AndAlso FirstType = Type.Section Then
                            FirstType = Type.Mixed
                            Exit For
                        Else
                            HasSection = True
                        End If
                    End If
                Next

                m_Type = FirstType

                ' Each GetValue call keeps the first item's value and clears the flag when a later
                ' item differs. For example, widths 100, 100 and 120 give Width 100 from index 0;
                ' index 1 matches, and index 2 clears m_SetWidth, so no width is shown or written.
                For I As Integer = 0 To m_Controls.Count - 1
                    Select Case m_Type
                        Case Type.Control
                            Tag = GetValue(CommonProperty.ControlTag, Tag, m_SetTag, I)
                            X = GetValue(CommonProperty.Left, X, m_SetX, I)
                            Y = GetValue(CommonProperty.Top, Y, m_SetY, I)
                            Height = GetValue(CommonProperty.Height, Height, m_SetHeight, I)
                            Width = GetValue(CommonProperty.Width, Width, m_SetWidth, I)
                        Case Type.SpecialControl
                            Height = GetValue(CommonProperty.Height, Height, m_SetHeight, I)
                    End Select
                    ' Visible is gathered for every type, so it is the only value compared for a
                    ' Mixed selection.
                    Visible = GetValue(CommonProperty.Visible, Visible, m_SetVisible, I)
                    If m_Type = Type.Section Then
                        CanGrow = GetValue(CommonProperty.SectionCanGrow, CanGrow, m_SetCanGrow, I)
                        CanShrink = GetValue(CommonProperty.SectionCanShrink, CanShrink, m_SetCanShrink, I)
                        SectionBackColor = GetValue(CommonProperty.SectionBackColor, SectionBackColor, m_SetBackColor, I)
                    End If
                Next

                ' A selection of several items has no single name, so the name is blanked and
                ' locked.
                Properties("name").ManagedValue = ""
                Properties("name").ReadOnly = True

                Select Case m_Type
                    Case Type.Control
                        Properties("Position.x").ReadOnly = False
                        Properties("Position.y").ReadOnly = False
                        Properties("Size.Height").ReadOnly = False
                        Properties("Size.Width").ReadOnly = False
                        ' A position or size is assigned only when all items share it. Otherwise
                        ' the field stays editable, but no value is assigned to it here.
                        If m_SetX Then Properties("Position.x").ManagedValue = X
                        If m_SetY Then Properties("Position.y").ManagedValue = Y
                        If m_SetHeight Then Properties("Size.Height").ManagedValue = Height
                        If m_SetWidth Then Properties("Size.Width").ManagedValue = Width

                        Properties("ControlPropertyName").ReadOnly = True
                        Properties("ControlTranslation").ReadOnly = True
                        Properties("ControlTranslateFormat").ReadOnly = True
                        Properties("ControlTag").ReadOnly = False
                        ' Unlike position and size, a tag that differs between items is cleared
                        ' and locked instead of being left editable.
                        If m_SetTag Then
                            Properties("ControlTag").ManagedValue = Tag
                        Else
                            Properties("ControlTag").ManagedValue = ""
                            Properties("ControlTag").ReadOnly = True
                        End If
                    ' For sections, only height, grow, shrink and back colour can be edited;
                    ' position and width are locked.
                    Case Type.Section
                        Properties("Size.Height").ReadOnly = False

                        If m_SetHeight Then Properties("Size.Height").ManagedValue = Height

                        Properties("Position.x").ReadOnly = True
                        Properties("Position.y").ReadOnly = True
                        Properties("Size.Width").ReadOnly = True

                        Properties("SectionCanGrow").ReadOnly = False
                        If m_SetCanGrow Then Properties("SectionCanGrow").ManagedValue = CanGrow
                        Properties("SectionCanShrink").ReadOnly = False
                        If m_SetCanShrink Then Properties("SectionCanShrink").ManagedValue = CanShrink
                        Properties("SectionBackColor").ReadOnly = False
                        If m_SetBackColor Then Properties("SectionBackColor").ManagedValue = SectionBackColor
                    ' Mixed, and any other type, allows only height and visibility to be edited.
                    ' The control-specific and section-specific fields are locked.
                    Case Else
                        Properties("Size.Height").ReadOnly = False

                        If m_SetHeight Then Properties("Size.Height").ManagedValue = Height

                        Properties("Position.x").ReadOnly = True
                        Properties("Position.y").ReadOnly = True
                        Properties("Size.Width").ReadOnly = True

                        Properties("ControlPropertyName").ReadOnly = True
                        Properties("ControlTranslation").ReadOnly = True
                        Properties("ControlTranslateFormat").ReadOnly = True

                        Properties("SectionCanGrow").ReadOnly = True
                        Properties("SectionCanShrink").ReadOnly = True
                        Properties("SectionBackColor").ReadOnly = True
                End Select

                ' When the items disagree on visibility, the field shows False and is locked.
                Properties("DefaultVisible").ReadOnly = Not m_SetVisible
                If m_SetVisible Then
                    Properties("DefaultVisible").ManagedValue = Visible
                Else
                    Properties("DefaultVisible").ManagedValue = False
                End If

            Finally
                m_IgnorePropertyChange = False
            End Try

        End Sub

        ''' <summary>
        ''' Runs on any property change and writes back every shared value to each selected item,
        ''' not only the value that changed. The base handler is notified first, even while
        ''' SetControl is filling the properties.
        ''' </summary>
        Protected Overrides Sub OnPropertyChanged(ByVal sender As BusinessProperty, ByVal OldValue As Object)
            MyBase.OnPropertyChanged(sender, OldValue)

            If m_IgnorePropertyChange Then Return
            If m_Controls Is Nothing Then Return

            For i As Integer = 0 To m_Controls.Count - 1
                ' For a Section selection, m_SetX, m_SetY and m_SetWidth are never compared and
                ' stay True. Likewise, for a Control selection the three section flags stay True,
                ' so these calls run for every item.
                If m_SetX Then SetControlValue(m_Controls(i), CommonProperty.Left, Properties("Position.x").Value)
                If m_SetY Then SetControlValue(m_Controls(i), CommonProperty.Top, Properties("Position.y").Value)
                If m_SetHeight Then SetControlValue(m_Controls(i), CommonProperty.Height, Properties("Size.Height").Value)
                If m_SetWidth Then SetControlValue(m_Controls(i), CommonProperty.Width, Properties("Size.Width").Value)
                If m_SetVisible Then SetControlValue(m_Controls(i), CommonProperty.Visible, CBool(Properties("DefaultVisible").Value))
                If m_SetTag Then SetControlValue(m_Controls(i), CommonProperty.ControlTag, CStr(Properties("ControlTag").Value))
                If m_SetCanGrow Then SetControlValue(m_Controls(i), CommonProperty.SectionCanGrow, CBool(Properties("SectionCanGrow").Value))
                If m_SetCanShrink Then SetControlValue(m_Controls(i), CommonProperty.SectionCanShrink, CBool(Properties("SectionCanShrink").Value))
                If m_SetBackColor Then SetControlValue(m_Controls(i), CommonProperty.SectionBackColor, CType(Properties("SectionBackColor").Value, Color))
            Next
        End Sub

        ''' <summary>
        ''' Compares one item against the first. Index 0 returns that item's own value. Later
        ''' indexes return OldValue unchanged and only clear SetValue, which is passed ByRef and so
        ''' clears the caller's m_Set flag, when they differ. Once a flag is cleared, later calls
        ''' skip the comparison. Positions and sizes are compared after CInt rounding, so Single
        ''' values 10.2 and 10.4 both become 10 and count as equal. Colours are compared by ARGB
        ''' value.
        ''' </summary>
        Private Function GetValue(ByVal Prop As CommonProperty, ByVal OldValue As Object, ByRef SetValue As Boolean, ByVal Index As Integer) As Object
            If Not SetValue Then Return OldValue
            If Index = 0 Then Return GetControlValue(m_Controls(Index), Prop)
            Select Case Prop
                Case CommonProperty.Name, CommonProperty.ControlDataField, CommonProperty.ControlTag
                    If CStr(OldValue) <> CStr(GetControlValue(m_Controls(Index), Prop)) Then SetValue = False
                Case CommonProperty.Left, CommonProperty.Top, CommonProperty.Height, CommonProperty.Width
                    If CInt(OldValue) <> CInt(GetControlValue(m_Controls(Index), Prop)) Then SetValue = False
                Case CommonProperty.SectionBackColor
                    If CType(OldValue, Color).ToArgb <> CType(GetControlValue(m_Controls(Index), Prop), Color).ToArgb Then SetValue = False
                Case CommonProperty.Visible, CommonProperty.SectionCanGrow, CommonProperty.SectionCanShrink
                    If CBool(OldValue) <> CBool(GetControlValue(m_Controls(Index), Prop)) Then SetValue = False
            End Select

            ' Properties not listed in the Select are never compared, so their flag stays True.
            Return OldValue
        End Function

    End Class

    ''' <summary>
    ''' Edits the page-break setting of a report header directly on the ReportHeader object.
    ''' </summary>
    Friend Class EditReportHeader
        Inherits EditBase
        Private m_Control As ReportHeader = Nothing

        Protected Overrides Sub OnCreate()
            MyBase.OnCreate()
            AddPageBreakSetting()
        End Sub

        Friend Overrides Sub SetControl(ByVal Control As Object)
            ' Assigned before the base SetControl runs, so anything the base does with m_Type
            ' already sees a section.
            m_Type = Type.Section

            MyBase.SetControl(Control)
            Try
                m_IgnorePropertyChange = True
                m_Control = CType(Control, ReportHeader)
                ' The NewPage enum is held as an Integer in the property and cast back to the
                ' NewPage enum on write.
                Properties("NewPage").ManagedValue = CType(m_Control.NewPage, Integer)
            Finally
                m_IgnorePropertyChange = False
            End Try

        End Sub

        ''' <summary>
        ''' Changes that arrive before SetControl, or while it fills the properties, are dropped,
        ''' and the base handler is not called for them either. Otherwise the base runs only after
        ''' the section has been updated.
        ''' </summary>
        Protected Overrides Sub OnPropertyChanged(ByVal sender As BusinessProperty, ByVal OldValue As Object)
            If m_IgnorePropertyChange Then Return
            If m_Control Is Nothing Then Return

            Select Case sender.Name
                Case "NewPage"
                    m_Control.NewPage = CType(sender.Value, GrapeCity.ActiveReports.SectionReportModel.NewPage)
            End Select

            MyBase.OnPropertyChanged(sender, OldValue)
        End Sub

    End Class

    ''' <summary>
    ''' Edits the page-break, keep-together and print-at-bottom settings directly on the
    ''' ReportFooter object.
    ''' </summary>
    Friend Class EditReportFooter
        Inherits EditBase
        Private m_Control As ReportFooter = Nothing

        Protected Overrides Sub OnCreate()
            MyBase.OnCreate()

            AddPageBreakSetting()

            ' Both are Boolean properties whose values are loaded from the footer in SetControl.
            Properties.Add("KeepTogether", BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean, True, PropertyInfo.ContentType.ctNormal, 0)
            Properties.Add("PrintAtBottom", BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean, True, PropertyInfo.ContentType.ctNormal, 0)
        End Sub

        Friend Overrides Sub SetControl(ByVal Control As Object)
            m_Type = Type.Section

            MyBase.SetControl(Control)
            Try
                m_IgnorePropertyChange = True
                m_Control = CType(Control, ReportFooter)
                ' Loaded in the same guarded block as the header editor, after the base SetControl
                ' has run.
                Properties("NewPage").ManagedValue = CType(m_Control.NewPage, Integer)
                Properties("KeepTogether").ManagedValue = m_Control.KeepTogether
                Properties("PrintAtBottom").ManagedValue = m_Control.PrintAtBottom
            Finally
                m_IgnorePropertyChange = False
            End Try

        End Sub

        ''' <summary>
        ''' The same guard order as the header editor: ignored changes never reach the base handler.
        ''' </summary>
        Protected Overrides Sub OnPropertyChanged(ByVal sender As BusinessProperty, ByVal OldValue As Object)
            If m_IgnorePropertyChange Then Return
            If m_Control Is Nothing Then Return

            Select Case sender.Name
                Case "NewPage"
                    m_Control.NewPage = CType(sender.Value, GrapeCity.ActiveReports.SectionReportModel.NewPage)
                Case "PrintAtBottom"
                    m_Control.PrintAtBottom = CType(sender.Value, Boolean)
                Case "KeepTogether"
                    m_Control.KeepTogether = CType(sender.Value, Boolean)
            End Select

            MyBase.OnPropertyChanged(sender, OldValue)
        End Sub

    End Class

    ''' <summary>
    ''' These four page header settings are neither read from nor written to the PageHeader object.
    ''' They live in the designer's special settings, keyed by the section name.
    ''' </summary>
    Friend Class EditPageHeader
        Inherits EditBase
        Private m_Control As PageHeader = Nothing

        Protected Overrides Sub OnCreate()
            MyBase.OnCreate()

            Properties.Add("PrintFrom2Page", BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean, True, PropertyInfo.ContentType.ctNormal, 0)
            Properties.Add("DateFilterVisible", BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean, True, PropertyInfo.ContentType.ctNormal, 0)

            ' The field lists are held as plain strings.
            Properties.Add("FieldsLeftHalf", BusinessProperty.BusinessPropertyDataTypeEnum.tString, True, PropertyInfo.ContentType.ctNormal, 0)
            Properties.Add("FieldsRightHalf", BusinessProperty.BusinessPropertyDataTypeEnum.tString, True, PropertyInfo.ContentType.ctNormal, 0)

        End Sub

        Friend Overrides Sub SetControl(ByVal Control As Object)
            m_Type = Type.Section

            MyBase.SetControl(Control)
            Try
                m_IgnorePropertyChange = True
                m_Control = CType(Control, PageHeader)
                ' Looked up by section name, and whatever GetAdditionalPropertyValue returns is
                ' assigned as is.
                Properties("PrintFrom2Page").ManagedValue = m_Designer.m_SpecialSettings.GetAdditionalPropertyValue(m_Control.Name, "PrintFrom2Page")
                Properties("DateFilterVisible").ManagedValue = m_Designer.m_SpecialSettings.GetAdditionalPropertyValue(m_Control.Name, "DateFilterVisible")
                Properties("FieldsLeftHalf").ManagedValue = m_Designer.m_SpecialSettings.GetAdditionalPropertyValue(m_Control.Name, "FieldsLeftHalf")
                Properties("FieldsRightHalf").ManagedValue = m_Designer.m_SpecialSettings.GetAdditionalPropertyValue(m_Control.Name, "FieldsRightHalf")
            Finally
                m_IgnorePropertyChange = False
            End Try

        End Sub

        Protected Overrides Sub OnPropertyChanged(ByVal sender As BusinessProperty, ByVal OldValue As Object)
            If m_IgnorePropertyChange Then Return
            If m_Control Is Nothing Then Return

            Select Case sender.Name
                Case "PrintFrom2Page"
                    ' Every case makes the same call, passing the section type PageHeader, the
                    ' section name, the property itself and its new value. A new property is saved
                    ' only if it is added to this Select.
                    m_Designer.m_SpecialSettings.SetAdditionalPropertyValue(Designer.ReportType.PageHeader, m_Control.Name, sender, sender.Value)
                Case "DateFilterVisible"
                    m_Designer.m_SpecialSettings.SetAdditionalPropertyValue(Designer.ReportType.PageHeader, m_Control.Name, sender, sender.Value)
                Case "FieldsLeftHalf"
                    m_Designer.m_SpecialSettings.SetAdditionalPropertyValue(Designer.ReportType.PageHeader, m_Control.Name, sender, sender.Value)
                Case "FieldsRightHalf"
                    m_Designer.m_SpecialSettings.SetAdditionalPropertyValue(Designer.ReportType.PageHeader, m_Control.Name, sender, sender.Value)
            End Select

            MyBase.OnPropertyChanged(sender, OldValue)
        End Sub

    End Class

    ''' <summary>
    ''' Keeps the page footer's PrintFrom2Page and IgnoreLastPage settings in the designer's special
    ''' settings, keyed by section name, rather than on the PageFooter object.
    ''' </summary>
    Friend Class EditPageFooter
        Inherits EditBase
        Private m_Control As PageFooter = Nothing

        Protected Overrides Sub OnCreate()
            MyBase.OnCreate()

            Properties.Add("PrintFrom2Page", BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean, True, PropertyInfo.ContentType.ctNormal, 0)
            Properties.Add("IgnoreLastPage", BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean, True, PropertyInfo.ContentType.ctNormal, 0)

        End Sub

        Friend Overrides Sub SetControl(ByVal Control As Object)
            m_Type = Type.Section

            MyBase.SetControl(Control)
            Try
                m_IgnorePropertyChange = True
                m_Control = CType(Control, PageFooter)
                ' Both values are read by the section name held in m_Control, which must be
                ' assigned first.
                Properties("PrintFrom2Page").ManagedValue = m_Designer.m_SpecialSettings.GetAdditionalPropertyValue(m_Control.Name, "PrintFrom2Page")
                Properties("IgnoreLastPage").ManagedValue = m_Designer.m_SpecialSettings.GetAdditionalPropertyValue(m_Control.Name, "IgnoreLastPage")
            Finally
                m_IgnorePropertyChange = False
            End Try

        End Sub

        Protected Overrides Sub OnPropertyChanged(ByVal sender As BusinessProperty, ByVal OldValue As Object)
            If m_IgnorePropertyChange Then Return
            If m_Control Is Nothing Then Return

            Select Case sender.Name
                Case "PrintFrom2Page"
                    ' Same call as in the page header editor, but tagged with
                    ' ReportType.PageFooter so the value is stored for a footer.
                    m_Designer.m_SpecialSettings.SetAdditionalPropertyValue(Designer.ReportType.PageFooter, m_Control.Name, sender, sender.Value)
                Case "IgnoreLastPage"
                    m_Designer.m_SpecialSettings.SetAdditionalPropertyValue(Designer.ReportType.PageFooter, m_Control.Name, sender, sender.Value)
            End Select

            MyBase.OnPropertyChanged(sender, OldValue)
        End Sub

    End Class

End Namespace
