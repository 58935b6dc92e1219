' Builds a property-editor panel for a single element of a section report in the designer: either
' a control on the report or a section. The panel keeps an editable value for each setting.
' SetControl loads the element's current values into those properties with change handling
' switched off. OnPropertyChanged then writes each user edit back to the element and refreshes the
' designer. Length values appear in the designer's current unit (inch or centimetre) and are
' always stored on the element in inches. OnLayout builds the form once, on the first time the
' panel is visible. Subclasses add their own groups of properties (alignment, padding, page break,
' line, font, data binding) with the protected Add… and Set… helpers.
Imports OblaTec.BW2Browser.Infos.PropertyInfo
Imports OblaTec.BW2Browser.Controls
Imports CheckBox = GrapeCity.ActiveReports.SectionReportModel.CheckBox
Imports GrapeCity.ActiveReports

Namespace Reports.ActiveReport.Designer
    Friend MustInherit Class EditBase
        Inherits OblaTec.BW2Browser.BusinessObjects.BusinessItem

        ''' <summary>
        ''' While True, OnPropertyChanged returns before writing anything to the element. SetControl
        ''' raises it so that loading values into the editor does not echo them straight back into
        ''' the report.
        ''' </summary>
        Friend m_IgnorePropertyChange As Boolean = False
        ''' <summary>
        ''' The report element being edited. It is either an ARControl or a Section; GetControlValue
        ''' and SetControlValue branch on which one it is, and anything else is ignored by both.
        ''' </summary>
        Private m_Control As Object = Nothing
        ''' <summary>
        ''' Set once the form has been built, so that OnLayout builds it only on the first visible
        ''' layout.
        ''' </summary>
        Private m_LayoutSet As Boolean = False
        ''' <summary>
        ''' Decides which rows and tabs FillLayout creates and which values SetControl loads. The
        ''' default, Control, is used unless a subclass sets another kind.
        ''' </summary>
        Friend m_Type As Type = Type.Control
        ''' <summary>
        ''' The owning designer. Unit conversion, renaming and the refresh after an edit all go
        ''' through it, so it must be set before any value is loaded or edited.
        ''' </summary>
        Friend m_Designer As Designer
        '----------------------------------------Layout
        Protected Overrides Sub OnCreate()
            ' The base properties must exist before anything below adds to them, because the
            ' layout and SetControl look each of them up by name.
            MyBase.OnCreate()

            ' These property names are the keys that FillLayout binds inputs to and that
            ' OnPropertyChanged switches on. Renaming one means changing all three places.
            Properties.Add("Name", OblaTec.BW2Browser.BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tString, True, OblaTec.BW2Browser.Infos.PropertyInfo.ContentType.ctNormal)
            Properties.Add("Position.x", OblaTec.BW2Browser.BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tDecimal, True, OblaTec.BW2Browser.Infos.PropertyInfo.ContentType.ctNormal)
            Properties.Add("Position.y", OblaTec.BW2Browser.BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tDecimal, True, OblaTec.BW2Browser.Infos.PropertyInfo.ContentType.ctNormal)
            Properties.Add("Size.Width", OblaTec.BW2Browser.BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tDecimal, True, OblaTec.BW2Browser.Infos.PropertyInfo.ContentType.ctNormal)
            Properties.Add("Size.Height", OblaTec.BW2Browser.BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tDecimal, True, OblaTec.BW2Browser.Infos.PropertyInfo.ContentType.ctNormal)
            Properties.Add("DefaultVisible", OblaTec.BW2Browser.BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean, True, OblaTec.BW2Browser.Infos.PropertyInfo.ContentType.ctNormal)
            Properties.Add("SectionCanGrow", OblaTec.BW2Browser.BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean, True, OblaTec.BW2Browser.Infos.PropertyInfo.ContentType.ctNormal)
            Properties.Add("SectionCanShrink", OblaTec.BW2Browser.BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean, True, OblaTec.BW2Browser.Infos.PropertyInfo.ContentType.ctNormal)
            Properties.Add("SectionBackColor", OblaTec.BW2Browser.BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tColor, True, OblaTec.BW2Browser.Infos.PropertyInfo.ContentType.ctNormal)

            ' Adds ControlPropertyName, ControlTranslation and ControlTranslateFormat.
            ' GetDataField and SetDataProperties later read and fill these with the same "Control"
            ' prefix.
            AddDataProperties("Control")

            Properties.Add("ControlTag", OblaTec.BW2Browser.BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tString, True, OblaTec.BW2Browser.Infos.PropertyInfo.ContentType.ctNormal)
        End Sub

        Protected Overrides Sub OnLayout()
            ' The flag is set before building, so if FillLayout throws, the half-built form is not
            ' rebuilt on the next layout. The error is only logged.
            If Visible AndAlso Not m_LayoutSet Then
                m_LayoutSet = True
                Try
                    Host.ShowStatusBar = False
                    FillLayout()
                    ' Called for its side effect: it fills the translation and format lists to
                    ' match the data field SetControl loaded. The returned string is discarded.
                    Call GetDataField("Control")
                Catch ex As Exception
                    Me.Portal.Trace.Log(ex, Me)
                End Try
            End If
        End Sub

        ''' <summary>
        ''' Hook that runs inside FillLayout after the base tabs are built and before the active
        ''' pages are chosen. Subclasses add their own inputs here.
        ''' </summary>
        Protected Overridable Sub OnFillLayout()

        End Sub

        Protected Sub FillLayout()
            ' The rest of the layout stacks the containers as chained pages, so the host style is
            ' forced to Chain first.
            If Host.Style <> OblaTec.BW2Browser.Forms.FormHostStyle.Chain Then
                Host.Style = OblaTec.BW2Browser.Forms.FormHostStyle.Chain
            End If

            Dim DataContainer As OblaTec.BW2Browser.Forms.Container = Nothing

            ' Passing Nothing makes this the first container. The data container is later added
            ' relative to it.
            Dim GeneralContainer As OblaTec.BW2Browser.Forms.Container = Host.AddContainer(Nothing)
            GeneralContainer.Name = "GeneralContainer"
            ' Height recalculation is held off while rows are added one at a time. The Finally
            ' block releases it again, even if building fails, before Host.Recalculate runs once.
            GeneralContainer.InhibitSetHeight = True
            Try
                '================================================================================================
                'Tab General
                '================================================================================================
                Dim lcwInout = GeneralContainer.GetRectangle.Width()
                ' Fixed widths in pixels for short numeric inputs, for the caption column and for
                ' checkbox inputs. Full-width rows use the container width instead.
                Dim lcwOther = 150
                Dim lcwCaption = 90
                Dim lcwCheckbox = 107

                ' The row height comes from the skin's base control height, so rows follow the
                ' active skin.
                Dim lcy = OblaTec.BW2Browser.Skin.BW2Skin.Instance.ControlSkin.ControlBaseHeight

                ' Left-only anchoring keeps an input at a fixed width. Left-and-right anchoring
                ' stretches full-width inputs when the container resizes.
                Dim laLeft = New OblaTec.BW2Browser.Forms.Anchor(True, False, False, False)
                Dim laLeftRight = New OblaTec.BW2Browser.Forms.Anchor(True, False, True, False)

                ' y is the top of the next row and starts 10 px from the top. Each finished row
                ' moves it down by that input's height plus a 2 px gap. tab numbers the inputs in
                ' the order they are added.
                Dim y As Integer = 10
                Dim tab As Integer = 1

                'Tab
                GeneralContainer.Page.Key = "GeneralPage"
                ' The tab is titled with the element's runtime type name only if SetControl ran
                ' before this first layout. Otherwise it keeps the default caption.
                Dim Caption As String = "Metrics"
                If Not m_Control Is Nothing Then
                    Caption = m_Control.GetType.Name
                End If
                GeneralContainer.Page.CaptionKey = Caption

                Dim i = Me.AddInput(GeneralContainer, New Point(GeneralContainer.LeftBorder, y), New Size(lcwInout, lcy), "Name", "Name", lcwCaption, laLeftRight, tab)
                y += i.Size.Height + 2
                tab += 1
                ' Sections get no tag row, so for them the Left row sits directly below Name.
                If Not m_Type = Type.Section Then
                    i = Me.AddInput(GeneralContainer, New Point(GeneralContainer.LeftBorder, y), New Size(lcwInout, lcy), "Tag 1", "ControlTag", lcwCaption, laLeftRight, tab)
                    y += i.Size.Height + 2
                    tab += 1
                End If

                i = Me.AddInput(GeneralContainer, New Point(GeneralContainer.LeftBorder, y), New Size(lcwOther, lcy), "Left", "Position.x", lcwCaption, laLeft, tab)
                tab += 1
                ' Visible shares the Left row: it starts 150 + 4 + LeftBorder + 15 px across. With
                ' a LeftBorder of 5 that is x = 174. y is advanced only after this second input.
                i = Me.AddInput(GeneralContainer, New Point(lcwOther + 4 + GeneralContainer.LeftBorder + 15, y), New Size(lcwCheckbox, lcy), "Visible", "DefaultVisible", lcwCaption, laLeft, tab)
                y += i.Size.Height + 2
                tab += 1
                i = Me.AddInput(GeneralContainer, New Point(GeneralContainer.LeftBorder, y), New Size(lcwOther, lcy), "Top", "Position.y", lcwCaption, laLeft, tab)
                y += i.Size.Height + 2
                tab += 1
                i = Me.AddInput(GeneralContainer, New Point(GeneralContainer.LeftBorder, y), New Size(lcwOther, lcy), "Width", "Size.Width", lcwCaption, laLeft, tab)
                y += i.Size.Height + 2
                tab += 1
                ' Height is the last base row on this tab; the row below it is kept for the caption
                ' input a subclass asks for (ConfigureCaptionControl).
                i = Me.AddInput(GeneralContainer, New Point(GeneralContainer.LeftBorder, y), New Size(lcwOther, lcy), "Height", "Size.Height", lcwCaption, laLeft, tab)
                tab += 1
                ' Keeps the container, the free row and the next tab index so that
                ' ConfigureCaptionControl can add its input later, outside this method.
                m_GeneralContainer = GeneralContainer
                ' The free row starts one row height plus 2 px below Height's top and spans the
                ' full input width.
                m_CaptionRow = New Rectangle(GeneralContainer.LeftBorder, y + i.Size.Height + 2, lcwInout, lcy)
                m_CaptionTab = tab

                'Tab2
                If Not m_Type = Type.Mixed AndAlso Not m_Type = Type.SpecialControl Then
                    DataContainer = Host.AddContainer(GeneralContainer)
                    DataContainer.Name = "DataContainer"
                    DataContainer.InhibitSetHeight = True

                    ' The second tab has its own row and tab-order counters, so y and tab start
                    ' over.
                    y = 10
                    tab = 1
                    DataContainer.Page.Key = "DataPage"
                    Select Case m_Type
                        Case Type.Control
                            DataContainer.Page.CaptionKey = "Data"
                            ' The three data inputs bind to the properties added by
                            ' AddDataProperties("Control"). Editing them recomposes the element's
                            ' DataField through GetDataField.
                            i = Me.AddInput(DataContainer, New Point(DataContainer.LeftBorder, y), New Size(lcwInout, lcy), "PropertyName", "ControlPropertyName", lcwCaption, laLeftRight, tab)
                            y += i.Size.Height + 2
                            tab += 1
                            i = Me.AddInput(DataContainer, New Point(DataContainer.LeftBorder, y), New Size(lcwInout, lcy), "CacheTranslation", "ControlTranslation", lcwCaption, laLeftRight, tab)
                            y += i.Size.Height + 2
                            tab += 1
                            i = Me.AddInput(DataContainer, New Point(DataContainer.LeftBorder, y), New Size(lcwInout, lcy), "CacheTranslationFormat", "ControlTranslateFormat", lcwCaption, laLeftRight, tab)
                        Case Type.Section
                            DataContainer.Page.CaptionKey = "Section"
                            ' Section inputs take their x position from the general container's
                            ' left border.
                            i = Me.AddInput(DataContainer, New Point(GeneralContainer.LeftBorder, y), New Size(lcwCheckbox, lcy), "CanGrow", "SectionCanGrow", lcwCaption, laLeft, tab)
                            y += i.Size.Height + 2
                            tab += 1
                            i = Me.AddInput(DataContainer, New Point(GeneralContainer.LeftBorder, y), New Size(lcwCheckbox, lcy), "CanShrink", "SectionCanShrink", lcwCaption, laLeft, tab)
                            ' The extra 10 px leaves a gap between the two checkboxes and the
                            ' Background row.
                            y += i.Size.Height + 2 + 10
                            tab += 1
                            i = Me.AddInput(DataContainer, New Point(GeneralContainer.LeftBorder, y), New Size(lcwInout, lcy), "Background", "SectionBackColor", lcwCaption, laLeftRight, tab)
                    End Select
                End If

                ' Called after both base tabs exist, so that a subclass can add to either
                ' container or call ConfigureCaptionControl.
                OnFillLayout()

                ' The general page is activated before the data page, one call per container.
                GeneralContainer.SetActivePage("GeneralPage")
                If DataContainer IsNot Nothing Then DataContainer.SetActivePage("DataPage")

            Finally
                GeneralContainer.InhibitSetHeight = False
                If DataContainer IsNot Nothing Then DataContainer.InhibitSetHeight = False
            End Try

            Host.Recalculate()
        End Sub

        Private m_GeneralContainer As OblaTec.BW2Browser.Forms.Container
        Private m_CaptionRow As Rectangle
        Private m_CaptionTab As Integer
        Private m_CaptionInput As OblaTec.BW2Browser.Controls.InputControl

        ''' <summary>
        ''' Adds the input of the control's caption property to the general tab, in the row below
        ''' Height. Subclasses call it after every layout; the input is added once, after the base
        ''' layout has built the tab.
        ''' </summary>
        Protected Sub ConfigureCaptionControl(PropertyName As String)
            ' Does nothing before FillLayout has stored the general container. It also does
            ' nothing after the caption input exists, so repeated calls after each layout add only
            ' one input.
            If m_GeneralContainer Is Nothing OrElse m_CaptionInput IsNot Nothing Then Return
            ' Uses the row and tab index saved by FillLayout, with the same 90 px caption width
            ' and left-and-right anchoring as the other full-width rows.
            m_CaptionInput = Me.AddInput(m_GeneralContainer, m_CaptionRow.Location, m_CaptionRow.Size, PropertyName, PropertyName, 90, New OblaTec.BW2Browser.Forms.Anchor(True, False, True, False), m_CaptionTab)
            Host.Recalculate()
        End Sub

        ''' <summary>
        ''' Creates one captioned input bound by name to a property of this item, places it and adds
        ''' it to the container. The caller uses the returned control's height to advance its row
        ''' position.
        ''' </summary>
        Private Function AddInput(Container As OblaTec.BW2Browser.Forms.Container, Position As Point, Size As Size, CaptionKey As String, PropertyName As String, CaptionWidth As Integer, Anchor As OblaTec.BW2Browser.Forms.Anchor, TabIndex As Integer) As OblaTec.BW2Browser.Controls.InputControl
            ' The input is created through the application's control factory by type name and cast
            ' to InputControl.
            Dim Ctrl = CType(Application.Controls.CreateInstance("InputControl", Container), OblaTec.BW2Browser.Controls.InputControl)
            Ctrl.Position = Position
            Ctrl.Size = Size
            Ctrl.CaptionKey = CaptionKey
            Ctrl.PropertyName = PropertyName
            Ctrl.CaptionWidth = CaptionWidth
            Ctrl.Anchor = Anchor
            Ctrl.TabIndex = TabIndex
            ' The starting size is recorded after Size is set, so the recorded value matches the
            ' layout just given.
            Ctrl.OriginalSize = Ctrl.Size
            Container.Add(Ctrl)
            Return Ctrl
        End Function

        Protected Overrides Sub OnVisibleChanged(NewVisible As Boolean)
            MyBase.OnVisibleChanged(NewVisible)
        End Sub

        '----------------------------------------Main
        Friend Overridable Sub SetControl(Control As Object)
            ' The element is stored before anything else, so the layout caption and
            ' OnPropertyChanged can use it even if loading values below fails.
            m_Control = Control
            Try
                ' Loading values sets properties that would otherwise fire OnPropertyChanged and
                ' write back to the element. The Finally block clears the flag again on every
                ' exit, including the early Exit Sub below.
                m_IgnorePropertyChange = True

                Properties("Name").ManagedValue = GetControlValue(m_Control, CommonProperty.Name)
                Properties("DefaultVisible").ManagedValue = GetControlValue(m_Control, CommonProperty.Visible)

                Select Case m_Type
                    ' Only the Control kind loads the tag, position, size and data binding. Other
                    ' kinds not listed here load just Name and Visible.
                    Case Type.Control
                        Properties("ControlTag").ManagedValue = GetControlValue(m_Control, CommonProperty.ControlTag)

                        Properties("Position.x").ManagedValue = GetControlValue(m_Control, CommonProperty.Left)
                        Properties("Position.y").ManagedValue = GetControlValue(m_Control, CommonProperty.Top)
                        Properties("Size.Height").ManagedValue = GetControlValue(m_Control, CommonProperty.Height)
                        Properties("Size.Width").ManagedValue = GetControlValue(m_Control, CommonProperty.Width)

                        ' Lines, page breaks, shapes and subreports are not bound to data here.
                        ' Their three data inputs are made read-only and loading stops, leaving
                        ' the data properties unset.
                        If TypeOf m_Control Is GrapeCity.ActiveReports.SectionReportModel.Line OrElse
                            TypeOf m_Control Is GrapeCity.ActiveReports.SectionReportModel.PageBreak OrElse
                            TypeOf m_Control Is GrapeCity.ActiveReports.SectionReportModel.Shape OrElse
                            TypeOf m_Control Is GrapeCity.ActiveReports.SectionReportModel.SubReport Then
                            Properties("ControlPropertyName").ReadOnly = True
                            Properties("ControlTranslation").ReadOnly = True
                            Properties("ControlTranslateFormat").ReadOnly = True
                            Exit Sub

                        End If

                        Try
                            ' Splits the element's DataField into the three data properties.
                            ' SetDataProperties throws ReportException when the field is not among
                            ' the designer's known data fields.
                            SetDataProperties("Control", CType(m_Control, GrapeCity.ActiveReports.SectionReportModel.ARControl).DataField)
                        Catch rex As ReportException
                            ' An unknown data field is cleared on the element itself, so the
                            ' report no longer refers to a field the editor cannot show.
                            CType(m_Control, GrapeCity.ActiveReports.SectionReportModel.ARControl).DataField = ""
                        End Try
                    ' Sections have a fixed name, position and width in this editor. Only height,
                    ' visibility and, for real sections, grow, shrink and back colour stay
                    ' editable.
                    Case Type.Section, Type.Mixed
                        Properties("Name").ReadOnly = True
                        Properties("Size.Height").ManagedValue = GetControlValue(m_Control, CommonProperty.Height)

                        If m_Type = Type.Section Then
                            Properties("SectionCanGrow").ManagedValue = GetControlValue(m_Control, CommonProperty.SectionCanGrow)
                            Properties("SectionCanShrink").ManagedValue = GetControlValue(m_Control, CommonProperty.SectionCanShrink)
                            Properties("SectionBackColor").ManagedValue = GetControlValue(m_Control, CommonProperty.SectionBackColor)
                        End If

                        Properties("Position.x").ReadOnly = True
                        Properties("Position.y").ReadOnly = True
                        Properties("Size.Width").ReadOnly = True
                End Select
            Finally
                m_IgnorePropertyChange = False
            End Try
        End Sub

        Protected Overrides Sub OnPropertyChanged(sender As OblaTec.BW2Browser.BusinessObjects.BusinessProperty, OldValue As Object)
            MyBase.OnPropertyChanged(sender, OldValue)

            ' Changes made while SetControl is loading values stop here after the base handler has
            ' run.
            If m_IgnorePropertyChange Then Exit Sub
            'Set the control property
            If m_Control Is Nothing Then Exit Sub

            ' Maps each editor property name to the element member it controls. Names not listed,
            ' such as subclass properties, only trigger the designer refresh at the end.
            Select Case sender.Name
                Case "Name" : SetControlValue(m_Control, CommonProperty.Name, sender.Value)
                Case "ControlTag" : SetControlValue(m_Control, CommonProperty.ControlTag, sender.Value)
                Case "DefaultVisible" : SetControlValue(m_Control, CommonProperty.Visible, sender.Value)
                Case "Position.x" : SetControlValue(m_Control, CommonProperty.Left, sender.Value)
                Case "Position.y" : SetControlValue(m_Control, CommonProperty.Top, sender.Value)
                Case "Size.Height" : SetControlValue(m_Control, CommonProperty.Height, sender.Value)
                Case "Size.Width" : SetControlValue(m_Control, CommonProperty.Width, sender.Value)
                Case "SectionCanGrow" : SetControlValue(m_Control, CommonProperty.SectionCanGrow, sender.Value)
                Case "SectionCanShrink" : SetControlValue(m_Control, CommonProperty.SectionCanShrink, sender.Value)
                Case "SectionBackColor" : SetControlValue(m_Control, CommonProperty.SectionBackColor, sender.Value)
                ' Changing the field or its translation rebuilds the translation and format lists
                ' through GetDataField before the DataField string is composed. For example, field
                ' "Amount" with format "Short" and no translation gives "Amount;Short".
                Case "ControlPropertyName",
                     "ControlTranslation" : SetControlValue(m_Control, CommonProperty.ControlDataField, GetDataField("Control"))
                ' A format change recomposes the string without rebuilding the lists, so the
                ' format list the user is picking from is not replaced while it is being used.
                Case "ControlTranslateFormat" : SetControlValue(m_Control, CommonProperty.ControlDataField, GetDataField("Control", False))
            End Select
            ' Runs after every handled or unhandled property name, so the designer surface shows
            ' the edit.
            m_Designer.InnerDesigner.Refresh()
        End Sub

        ''' <summary>
        ''' Names the element members the editor can read and write. GetControlValue and
        ''' SetControlValue translate each one into the matching ARControl or Section member.
        ''' </summary>
        Protected Enum CommonProperty
            Name = 1
            ControlTag = 2
            Visible = 3
            Left = 4
            Top = 5
            Height = 6
            Width = 7
            ControlDataField = 8
            SectionCanGrow = 9
            SectionCanShrink = 10
            SectionBackColor = 11
        End Enum

        ''' <summary>
        ''' Reads one member from a control or a section. Lengths are converted to the designer's
        ''' unit. A member the element kind does not handle, such as Left on a section, or an
        ''' element of another type, falls through and returns Nothing.
        ''' </summary>
        Protected Function GetControlValue(Ctrl As Object, Prop As CommonProperty) As Object
            If TypeOf Ctrl Is GrapeCity.ActiveReports.SectionReportModel.ARControl Then
                Select Case Prop
                    Case CommonProperty.Name : Return CType(Ctrl, GrapeCity.ActiveReports.SectionReportModel.ARControl).Name
                    Case CommonProperty.Left : Return ValidateUnit(CType(Ctrl, GrapeCity.ActiveReports.SectionReportModel.ARControl).Left)
                    Case CommonProperty.Top : Return ValidateUnit(CType(Ctrl, GrapeCity.ActiveReports.SectionReportModel.ARControl).Top)
                    Case CommonProperty.Height : Return ValidateUnit(CType(Ctrl, GrapeCity.ActiveReports.SectionReportModel.ARControl).Height)
                    Case CommonProperty.Width : Return ValidateUnit(CType(Ctrl, GrapeCity.ActiveReports.SectionReportModel.ARControl).Width)
                    Case CommonProperty.Visible : Return CType(Ctrl, GrapeCity.ActiveReports.SectionReportModel.ARControl).Visible

                    Case CommonProperty.ControlTag : Return CType(Ctrl, GrapeCity.ActiveReports.SectionReportModel.ARControl).Tag
                    Case CommonProperty.ControlDataField : Return CType(Ctrl, GrapeCity.ActiveReports.SectionReportModel.ARControl).DataField
                End Select
            ElseIf TypeOf Ctrl Is GrapeCity.ActiveReports.SectionReportModel.Section Then
                Select Case Prop
                    Case CommonProperty.Name : Return CType(Ctrl, GrapeCity.ActiveReports.SectionReportModel.Section).Name
                    Case CommonProperty.Height : Return ValidateUnit(CType(Ctrl, GrapeCity.ActiveReports.SectionReportModel.Section).Height)
                    Case CommonProperty.Visible : Return CType(Ctrl, GrapeCity.ActiveReports.SectionReportModel.Section).Visible

                    Case CommonProperty.SectionCanGrow : Return CType(Ctrl, GrapeCity.ActiveReports.SectionReportModel.Section).CanGrow
                    Case CommonProperty.SectionCanShrink : Return CType(Ctrl, GrapeCity.ActiveReports.SectionReportModel.Section).CanShrink
                    Case CommonProperty.SectionBackColor : Return CType(Ctrl, GrapeCity.ActiveReports.SectionReportModel.Section).BackColor
                End Select
            End If
        End Function

        ''' <summary>
        ''' Writes one member to a control or a section. Lengths are converted back to inches first.
        ''' Any failure is logged and, if the panel is visible, shown in a message box instead of
        ''' being thrown.
        ''' </summary>
        Protected Sub SetControlValue(Ctrl As Object, Prop As CommonProperty, Value As Object)
            Try
                If TypeOf Ctrl Is GrapeCity.ActiveReports.SectionReportModel.ARControl Then
                    Select Case Prop
                        Case CommonProperty.Name
                            With CType(Ctrl, GrapeCity.ActiveReports.SectionReportModel.ARControl)
                                ' The designer's extra settings are updated while .Name still
                                ' holds the old name, so they can be matched to the old name
                                ' before the element is renamed.
                                m_Designer.m_SpecialSettings.UpdateAdditionalProperty(.Name, OblaTec.BusinessSuite.Reports.ActiveReport.Reports.SpecialSettings.AdditionalPropertyItem.Name, Value)
                                .Name = Value
                            End With
                        Case CommonProperty.Left : CType(Ctrl, GrapeCity.ActiveReports.SectionReportModel.ARControl).Left = AssertInch(Value)
                        Case CommonProperty.Top : CType(Ctrl, GrapeCity.ActiveReports.SectionReportModel.ARControl).Top = AssertInch(Value)
                        Case CommonProperty.Height : CType(Ctrl, GrapeCity.ActiveReports.SectionReportModel.ARControl).Height = AssertInch(Value)
                        Case CommonProperty.Width : CType(Ctrl, GrapeCity.ActiveReports.SectionReportModel.ARControl).Width = AssertInch(Value)
                        Case CommonProperty.Visible : CType(Ctrl, GrapeCity.ActiveReports.SectionReportModel.ARControl).Visible = Value

                        ' The tag is always stored as a string.
                        Case CommonProperty.ControlTag : CType(Ctrl, GrapeCity.ActiveReports.SectionReportModel.ARControl).Tag = CStr(Value)
                        Case CommonProperty.ControlDataField : CType(Ctrl, GrapeCity.ActiveReports.SectionReportModel.ARControl).DataField = Value
                    End Select
                ElseIf TypeOf Ctrl Is GrapeCity.ActiveReports.SectionReportModel.Section Then
                    Select Case Prop
                        Case CommonProperty.Name
                            With CType(Ctrl, GrapeCity.ActiveReports.SectionReportModel.Section)
                                m_Designer.m_SpecialSettings.UpdateAdditionalProperty(.Name, OblaTec.BusinessSuite.Reports.ActiveReport.Reports.SpecialSettings.AdditionalPropertyItem.Name, Value)
                                .Name = Value
                            End With
                        Case CommonProperty.Height : CType(Ctrl, GrapeCity.ActiveReports.SectionReportModel.Section).Height = AssertInch(Value)
                        Case CommonProperty.Visible : CType(Ctrl, GrapeCity.ActiveReports.SectionReportModel.Section).Visible = Value

                        Case CommonProperty.SectionCanGrow : CType(Ctrl, GrapeCity.ActiveReports.SectionReportModel.Section).CanGrow = Value
                        Case CommonProperty.SectionCanShrink : CType(Ctrl, GrapeCity.ActiveReports.SectionReportModel.Section).CanShrink = Value
                        Case CommonProperty.SectionBackColor : CType(Ctrl, GrapeCity.ActiveReports.SectionReportModel.Section).BackColor = Value
                    End Select
                End If
            Catch ex As Exception
                Me.Portal.Trace.Log(ex, Me)
                ' The message box appears only while the panel is shown. Otherwise the exception
                ' is only logged.
                If Visible Then MsgBox(ex.ToString, "Prime", BW2Browser.Forms.MessageBoxStyle.Critical, BW2Browser.Forms.MessageBoxButtonStyle.OKOnly, Nothing, "")
            End Try
        End Sub

        ''' <summary>
        ''' The report keeps lengths in inches. For display they are converted to centimetres unless
        ''' the designer works in inches, so 1 inch is shown as 2.54 when the unit is centimetres.
        ''' </summary>
        Protected Function ValidateUnit(InchValue As Single) As Single
            If m_Designer.InnerDesigner.DesignerUnits = GrapeCity.ActiveReports.Design.MeasurementUnits.Inch Then
                Return InchValue
            Else
                Return GrapeCity.ActiveReports.SectionReport.InchToCm(InchValue)
            End If
        End Function

        ''' <summary>
        ''' The reverse of ValidateUnit: a value entered in centimetres is turned back into inches
        ''' before it is stored, so 2.54 becomes 1. Any other unit passes through unchanged.
        ''' </summary>
        Public Function AssertInch(Value As Single) As Single
            If m_Designer.InnerDesigner.DesignerUnits = GrapeCity.ActiveReports.Design.MeasurementUnits.Centimeter Then
                Value = GrapeCity.ActiveReports.SectionReport.CmToInch(Value)
            End If
            Return Value
        End Function
        '----------------------------------------Alignment
        Protected Sub AddAlignment()
            ' Integer property whose list keys 0 to 3 are the alignment choices. Item 0 is
            ' preselected.
            Properties.Add("Alignment", BW2Browser.BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tInteger, True, BW2Browser.Infos.PropertyInfo.ContentType.ctNormal)

            Dim ListItems As New BW2Browser.Tools.ListItems(True)
            ListItems.Add(0, "Left")
            ListItems.Add(1, "Center")
            ListItems.Add(2, "Right")
            ListItems.Add(3, "Justify")
            ListItems.Item(0).Selected = True
            Properties("Alignment").ListItems = ListItems
        End Sub

        Protected Sub AddVerticalAlignment()
            ' Integer property with list keys 0 to 2 for top, middle and bottom. The first entry
            ' is preselected.
            Properties.Add("VerticalAlignment", BW2Browser.BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tInteger, True, BW2Browser.Infos.PropertyInfo.ContentType.ctNormal)

            Dim ListItems As New BW2Browser.Tools.ListItems(True)
            ListItems.Add(0, "Top")
            ListItems.Add(1, "Middle")
            ListItems.Add(2, "Bottom")
            ListItems.Item(0).Selected = True
            Properties("VerticalAlignment").ListItems = ListItems
        End Sub

        Protected Sub AddAlignmentJustifyDetails()
            ' Integer property with list keys 0 to 2 for the justify modes used with justified
            ' alignment. Auto is preselected.
            Properties.Add("TextJustify", BW2Browser.BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tInteger, True, BW2Browser.Infos.PropertyInfo.ContentType.ctNormal)

            Dim ListItems As New BW2Browser.Tools.ListItems(True)
            ListItems.Add(0, "Auto")
            ListItems.Add(1, "Distribute")
            ListItems.Add(2, "DistributeAllLines")
            ListItems.Item(0).Selected = True
            Properties("TextJustify").ListItems = ListItems
        End Sub

        '----------------------------------------Padding
        Protected Sub AddPadding()
            ' PaddingAll applies one value to every side. SetPaddingProperties and SetPadding make
            ' the four side properties read-only whenever it is above 0.
            Properties.Add("PaddingAll", OblaTec.BW2Browser.BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tInteger, True, OblaTec.BW2Browser.Infos.PropertyInfo.ContentType.ctNormal)

            Properties.Add("PaddingLeft", OblaTec.BW2Browser.BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tInteger, True, OblaTec.BW2Browser.Infos.PropertyInfo.ContentType.ctNormal)
            Properties.Add("PaddingTop", OblaTec.BW2Browser.BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tInteger, True, OblaTec.BW2Browser.Infos.PropertyInfo.ContentType.ctNormal)
            Properties.Add("PaddingRight", OblaTec.BW2Browser.BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tInteger, True, OblaTec.BW2Browser.Infos.PropertyInfo.ContentType.ctNormal)
            Properties.Add("PaddingBottom", OblaTec.BW2Browser.BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tInteger, True, OblaTec.BW2Browser.Infos.PropertyInfo.ContentType.ctNormal)
        End Sub

        Protected Sub SetPaddingProperties(Padding As PaddingEx)
            ' Copies an existing padding into the editor and locks the individual sides when a
            ' single all-sides value is in use. The sides still show their current values.
            Properties("PaddingAll").ManagedValue = Padding.All

            Dim AllSet As Boolean = Padding.All > 0
            With Properties("PaddingLeft") : .ManagedValue = Padding.Left : .ReadOnly = AllSet : End With
            With Properties("PaddingTop") : .ManagedValue = Padding.Top : .ReadOnly = AllSet : End With
            With Properties("PaddingRight") : .ManagedValue = Padding.Right : .ReadOnly = AllSet : End With
            With Properties("PaddingBottom") : .ManagedValue = Padding.Bottom : .ReadOnly = AllSet : End With
        End Sub

        Protected Sub SetPadding(Control As Object)
            Dim Padding As New PaddingEx
            ' The side values are read from the editor only when no all-sides value is set. With
            ' PaddingAll = 4, the four side properties are not copied into the new padding.
            Padding.All = Properties("PaddingAll").Value
            If Padding.All <= 0 Then
                Padding.Left = Properties("PaddingLeft").Value
                Padding.Top = Properties("PaddingTop").Value
                Padding.Right = Properties("PaddingRight").Value
                Padding.Bottom = Properties("PaddingBottom").Value
            End If

            ' Only labels, text boxes and checkboxes receive the padding. Other element types are
            ' left unchanged, though the side locks below are still updated.
            If TypeOf Control Is GrapeCity.ActiveReports.SectionReportModel.Label Then
                CType(Control, GrapeCity.ActiveReports.SectionReportModel.Label).Padding = Padding
            ElseIf TypeOf Control Is GrapeCity.ActiveReports.SectionReportModel.TextBox Then
                CType(Control, GrapeCity.ActiveReports.SectionReportModel.TextBox).Padding = Padding
            ElseIf TypeOf Control Is GrapeCity.ActiveReports.SectionReportModel.CheckBox Then
                CType(Control, GrapeCity.ActiveReports.SectionReportModel.CheckBox).Padding = Padding
            End If

            Dim AllSet As Boolean = Padding.All > 0
            Properties("PaddingLeft").ReadOnly = AllSet
            Properties("PaddingTop").ReadOnly = AllSet
            Properties("PaddingRight").ReadOnly = AllSet
            Properties("PaddingBottom").ReadOnly = AllSet
        End Sub

        '----------------------------------------PageBreak
        Protected Sub AddPageBreakSetting()
            ' Integer property where key 0 is an empty choice and keys 1 to 3 are the before,
            ' after and both positions for a new page.
            Properties.Add("NewPage", OblaTec.BW2Browser.BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tInteger, True, OblaTec.BW2Browser.Infos.PropertyInfo.ContentType.ctNormal)

            Dim ListItems As New OblaTec.BW2Browser.Tools.ListItems(True)
            ListItems.Add(0, "")
            ListItems.Add(1, "BeforePrint")
            ListItems.Add(2, "AfterPrint")
            ListItems.Add(3, "BeforeAfterPrint")
            ListItems.Item(0).Selected = True
            Properties("NewPage").ListItems = ListItems
        End Sub

        Protected Sub AddColumnBreakSetting()
            ' Same choices as the page break setting, for starting a new column.
            Properties.Add("NewColumn", OblaTec.BW2Browser.BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tInteger, True, OblaTec.BW2Browser.Infos.PropertyInfo.ContentType.ctNormal)

            Dim ListItems As New OblaTec.BW2Browser.Tools.ListItems(True)
            ListItems.Add(0, "")
            ListItems.Add(1, "BeforePrint")
            ListItems.Add(2, "AfterPrint")
            ListItems.Add(3, "BeforeAfterPrint")
            ListItems.Item(0).Selected = True
            Properties("NewColumn").ListItems = ListItems
        End Sub

        '----------------------------------------Line
        Protected Sub AddLineSettings(Prefix As String)
            ' The prefix lets one editor carry several independent line setting groups, each with
            ' its own colour, style and weight properties.
            Properties.Add(Prefix & "LineColor", OblaTec.BW2Browser.BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tColor, True, OblaTec.BW2Browser.Infos.PropertyInfo.ContentType.ctNormal)

            Properties.Add(Prefix & "LineStyle", OblaTec.BW2Browser.BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tInteger, True, OblaTec.BW2Browser.Infos.PropertyInfo.ContentType.ctNormal)
            ' Style keys 0 to 5 in a fixed order, with Transparent preselected.
            Dim LineStyles As New OblaTec.BW2Browser.Tools.ListItems(True)
            LineStyles.Add(0, "Transparent")
            LineStyles.Add(1, "Solid")
            LineStyles.Add(2, "Dash")
            LineStyles.Add(3, "Dot")
            LineStyles.Add(4, "DashDot")
            LineStyles.Add(5, "DashDotDot")
            LineStyles.Item(0).Selected = True
            Properties(Prefix & "LineStyle").ListItems = LineStyles

            Properties.Add(Prefix & "LineWeight", OblaTec.BW2Browser.BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tDecimal, True, OblaTec.BW2Browser.Infos.PropertyInfo.ContentType.ctNormal)
        End Sub

        '----------------------------------------DataFields
        Private Sub AddCachedFields(BOID As Int64, ListItems As OblaTec.BW2Browser.Tools.ListItems)
            ' Only IDs that are business objects and not business object groups are expanded. Any
            ' other ID adds nothing.
            If Not Me.Portal.ConfigurationInfo.BusinessObjectGroupInfos.Exists(BOID) _
                AndAlso Me.Portal.ConfigurationInfo.BusinessObjectInfos.Exists(BOID) Then
                Dim BOInfo As OblaTec.BW2Browser.Infos.BusinessObjectInfo = Me.Portal.ConfigurationInfo.BusinessObjectInfos(BOID)
                If BOInfo IsNot Nothing Then
                    Dim i = 0
                    ' CachedProperties is a semicolon-separated list.
                    Dim Props() As String = Split(BOInfo.CachedProperties, ";")
                    For i = 0 To Props.GetUpperBound(0)
                        ' Skips empty names, names already in the list by caption or by key (so a
                        ' repeat from another level is not added twice), and names ending in "_id"
                        ' in any letter case.
                        If Props(i) <> "" AndAlso Not ListItems.CaptionExists("[{" & Props(i) & "}]") AndAlso Not ListItems.KeyExists("[{" & Props(i) & "}]") AndAlso
                            Not Props(i).ToLower.EndsWith("_id") Then
                            ListItems.Add("[{" & Props(i) & "}]", "[{" & Props(i) & "}]")
                        End If
                    Next
                End If
            End If
        End Sub

        ''' <summary>
        ''' A field can be translated only if its name ends in "_ID" or "_BOID" (case-sensitive) and
        ''' the designer reports an ID data type for it. In every other case, including an empty
        ''' name, the function returns the default False.
        ''' </summary>
        Private Function IsTranslateable(PropertyName As String) As Boolean
            If PropertyName <> "" Then
                If PropertyName.EndsWith("_ID") OrElse PropertyName.EndsWith("_BOID") Then
                    If BW2Browser.BusinessObjects.BusinessProperties.GetPropertyDatatype(m_Designer.GetDataType(PropertyName)) = BW2Browser.BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tID Then
                        Return True
                    End If
                End If
            End If
        End Function

        Private Sub SetTranslations(Prefix As String, FieldName As String, IsTranslateable As Boolean)
            ' The property name is built from the prefix, e.g. "ControlTranslation" for the prefix
            ' "Control".
            Dim sTranslation As String = Prefix & "Translation"
            Properties(sTranslation).ReadOnly = Not IsTranslateable
            If IsTranslateable Then
                ' Keeps the current translation if one is set and otherwise uses the field name
                ' itself as the value to select.
                Dim Value As String = Properties(sTranslation).Value
                If Value = "" Then Value = FieldName
                ' The choices come from the cache's fields for this field. If the cache has none,
                ' the field itself is the only real entry.
                Dim ListItems As New OblaTec.BW2Browser.Tools.ListItems(Me.Portal.Cache.GetCacheFields(FieldName), False)

                If ListItems.Count = 0 Then
                    ListItems.Add(FieldName, FieldName)
                End If
                ' The empty entry lets the user pick no translation. Because the list is sorted
                ' afterwards, its position depends on the sort.
                ListItems.Add("", "") 'First Empty Entry
                ListItems.Sort()

                Properties(sTranslation).ListItems = ListItems
                ' The value is applied only if it is in the new list. Otherwise the property keeps
                ' whatever it already held.
                If ListItems.KeyExists(Value) Then
                    Properties(sTranslation).ManagedValue = Value
                End If
            Else
                ' A field that cannot be translated loses any previous translation.
                Properties(sTranslation).ManagedValue = Nothing
            End If
        End Sub

        Private Sub SetTranslateFormats(Prefix As String, IsTranslateable As Boolean)
            Dim sTranslateFormat As String = Prefix & "TranslateFormat"
            Properties(sTranslateFormat).ReadOnly = Not IsTranslateable
            If IsTranslateable Then
                Dim Value As String = Properties(sTranslateFormat).Value
                ' "Medium" is preselected when no format has been chosen yet.
                If Value = "" Then Value = "Medium"
                ' The four fixed formats always come first. The cached fields of the related
                ' business objects are appended after them.
                Dim ListItems As New OblaTec.BW2Browser.Tools.ListItems(False)
                ListItems.Add("Short", "Short")
                ListItems.Add("Medium", "Medium")
                ListItems.Add("Long", "Long")
                ListItems.Add("PictureName", "PictureName")

                Try
                    Dim TranslationField As String = CStr(Properties(Prefix & "Translation").Value)
                    ' A translation with no "\" draws its cached fields from the report's own
                    ' business object. A path containing "\" uses every business object on the
                    ' last level of the cache's translation tree for that path.
                    If InStr(TranslationField, "\") <= 0 Then
                        If m_Designer IsNot Nothing Then
                            AddCachedFields(m_Designer.ReportEngine.ReportBusinessObjectID, ListItems)
                        End If
                    Else
                        Dim CacheLevels() As Int64 = Me.Portal.Cache.GetTranslationTree(TranslationField).GetLastLevelBOIDs
                        For Level = 0 To CacheLevels.GetUpperBound(0)
                            AddCachedFields(CacheLevels(Level), ListItems)
                        Next
                    End If
                Catch ex As Exception
                    Me.Portal.Trace.Log(ex, Me)
                End Try
                Properties(sTranslateFormat).ListItems = ListItems
                ' As with translations, the chosen format is applied only if it appears in the
                ' rebuilt list.
                If ListItems.KeyExists(Value) Then Properties(sTranslateFormat).ManagedValue = Value
            Else
                Properties(sTranslateFormat).ManagedValue = Nothing
            End If
        End Sub

        ''' <summary>
        ''' Builds the DataField string for the element from the editor's data properties. With
        ''' UpdateField True it first rebuilds the translation and format lists for the selected
        ''' field, which can change the translation and format values that are read next.
        ''' </summary>
        Friend Function GetDataField(Prefix As String, Optional UpdateField As Boolean = True) As String
            Dim ret As String = ""
            Dim PropertyName As String = CType(Properties(Prefix & "PropertyName").Value, String)
            ' The structure is parsed from the selected field, but FieldName is taken from it only
            ' when a field is chosen.
            Dim DataFieldStructure As DataBinder.Field = DataBinder.GetDataFieldStructure(PropertyName)
            If UpdateField Then
                Dim FieldName As String = ""
                Dim Translateable As Boolean = False
                If PropertyName <> "" Then
                    FieldName = DataFieldStructure.FieldName
                    Translateable = IsTranslateable(FieldName)
                End If

                ' With no field chosen, FieldName is "" and Translateable is False, so both lists
                ' are cleared and locked.
                SetTranslations(Prefix, FieldName, Translateable)
                SetTranslateFormats(Prefix, Translateable)
            End If
            Dim Translation As String = CStr(Properties(Prefix & "Translation").Value)
            Dim TranslateFormat As String = CStr(Properties(Prefix & "TranslateFormat").Value)

            If PropertyName <> "" Then
                ' Without a translation the chosen field name is used as it stands.
                If Translation = "" Then
                    ret = PropertyName
                Else
                    ' With a translation the field's prefixes are kept and the "[{" and "}]"
                    ' markers are stripped. For example, the translation "[{Name}]" contributes
                    ' "Name" after the field's prefixes.
                    ret = DataFieldStructure.AdditionalPrefix & DataBinder.GetPrefix(DataFieldStructure.Prefix) & Replace(Replace(Translation, "[{", ""), "}]", "")
                End If

                ' The format is appended after a semicolon whenever one is set, even when there is
                ' no translation.
                If TranslateFormat <> "" Then
                    ret &= ";" & TranslateFormat
                End If
            End If
            Return ret
        End Function

        ''' <summary>
        ''' Lists the designer's known data fields as selectable values, with an empty first entry
        ''' for "no field". Without a designer only that empty entry is returned.
        ''' </summary>
        Friend Function GetDataFields() As OblaTec.BW2Browser.Tools.ListItems
            Dim ret As New OblaTec.BW2Browser.Tools.ListItems(False)
            ret.Add("", "")
            If m_Designer IsNot Nothing Then
                For Each key In m_Designer.DataFields.Keys
                    Dim Value = CStr(m_Designer.DataFields(key))
                    ret.Add(Value, Value)
                Next
                ' Sorting is skipped when only the empty entry is present.
                If ret.Count > 1 Then ret.Sort()
            End If
            Return ret
        End Function

        Friend Sub AddDataProperties(Prefix As String)
            ' The three names share the prefix that GetDataField, SetDataProperties,
            ' SetTranslations and SetTranslateFormats use to find them.
            Properties.Add(Prefix & "PropertyName", OblaTec.BW2Browser.BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tString, True, OblaTec.BW2Browser.Infos.PropertyInfo.ContentType.ctNormal)
            Properties.Add(Prefix & "Translation", OblaTec.BW2Browser.BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tString, True, OblaTec.BW2Browser.Infos.PropertyInfo.ContentType.ctNormal)
            Properties.Add(Prefix & "TranslateFormat", OblaTec.BW2Browser.BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tString, False, OblaTec.BW2Browser.Infos.PropertyInfo.ContentType.ctNormal)
        End Sub

        ''' <summary>
        ''' Splits an existing DataField into the editor's field, translation and format values,
        ''' using the same key form that GetDataField builds.
        ''' </summary>
        Friend Sub SetDataProperties(Prefix As String, DataField As String)
            Dim DataFieldStructure As DataBinder.Field = DataBinder.GetDataFieldStructure(DataField)
            Dim ListItems = GetDataFields()
            Properties(Prefix & "PropertyName").ListItems = ListItems
            ' The key is the field's prefixes plus its bare field name, without translation or
            ' format. It must match one of the designer's data fields.
            Dim sKey As String = DataFieldStructure.AdditionalPrefix & DataBinder.GetPrefix(DataFieldStructure.Prefix) & DataFieldStructure.FieldName
            If ListItems.KeyExists(sKey) Then
                Properties(Prefix & "PropertyName").ManagedValue = sKey
                Properties(Prefix & "Translation").ManagedValue = DataFieldStructure.Translation
                Properties(Prefix & "TranslateFormat").ManagedValue = DataFieldStructure.CacheFormat
            Else
                ' An unknown field is reported as a ReportException. SetControl catches it and
                ' clears the element's DataField.
                Throw New ReportException("Not Existing")
            End If
        End Sub

        '----------------------------------------Font
        Protected Sub AddFontProperties()
            Properties.Add("FontName", OblaTec.BW2Browser.BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tString, True, OblaTec.BW2Browser.Infos.PropertyInfo.ContentType.ctNormal)
            ' Font names and sizes are offered as pick lists supplied by the Designer type.
            Dim ListItems As OblaTec.BW2Browser.Tools.ListItems = Designer.GetFontNameList(False)
            Properties("FontName").ListItems = ListItems

            Properties.Add("FontSize", OblaTec.BW2Browser.BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tDecimal, False, OblaTec.BW2Browser.Infos.PropertyInfo.ContentType.ctNormal)
            Properties("FontSize").ListItems = Designer.GetFontSizes(False)

            Properties.Add("FontBold", OblaTec.BW2Browser.BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean, True, OblaTec.BW2Browser.Infos.PropertyInfo.ContentType.ctNormal)
            Properties.Add("FontItalic", OblaTec.BW2Browser.BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean, True, OblaTec.BW2Browser.Infos.PropertyInfo.ContentType.ctNormal)
            Properties.Add("FontUnderline", OblaTec.BW2Browser.BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean, True, OblaTec.BW2Browser.Infos.PropertyInfo.ContentType.ctNormal)
            Properties.Add("FontStrikeout", OblaTec.BW2Browser.BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean, True, OblaTec.BW2Browser.Infos.PropertyInfo.ContentType.ctNormal)

            Properties.Add("FontColor", OblaTec.BW2Browser.BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tColor, True, OblaTec.BW2Browser.Infos.PropertyInfo.ContentType.ctNormal)
        End Sub

        ''' <summary>
        ''' Copies a font and colour into the editor. When DisableFontProperties is True, every font
        ''' property is made read-only together while still showing its values.
        ''' </summary>
        Protected Sub SetFontProperties(Font As Font, FontColor As Color, DisableFontProperties As Boolean)
            Properties("FontName").ManagedValue = Font.Name
            Properties("FontName").ReadOnly = DisableFontProperties
            Properties("FontSize").ManagedValue = Font.Size
            Properties("FontSize").ReadOnly = DisableFontProperties

            Properties("FontBold").ManagedValue = Font.Bold
            Properties("FontBold").ReadOnly = DisableFontProperties
            Properties("FontItalic").ManagedValue = Font.Italic
            Properties("FontItalic").ReadOnly = DisableFontProperties
            Properties("FontUnderline").ManagedValue = Font.Underline
            Properties("FontUnderline").ReadOnly = DisableFontProperties
            Properties("FontStrikeout").ManagedValue = Font.Strikeout
            Properties("FontStrikeout").ReadOnly = DisableFontProperties

            Properties("FontColor").ManagedValue = FontColor
            Properties("FontColor").ReadOnly = DisableFontProperties
        End Sub

        ''' <summary>
        ''' Builds a new font from the editor values and applies it to labels, text boxes and
        ''' checkboxes. Other element types are left unchanged, though the designer's font state is
        ''' still updated.
        ''' </summary>
        Protected Sub SetFont(Control As Object)
            Dim FontName As String = Properties("FontName").Value
            Dim FontSize As Single = Properties("FontSize").Value
            Dim FontBold As Boolean = Properties("FontBold").Value
            Dim FontItalic As Boolean = Properties("FontItalic").Value
            Dim FontUnderline As Boolean = Properties("FontUnderline").Value
            Dim FontStrikeout As Boolean = Properties("FontStrikeout").Value

            If m_Designer IsNot Nothing Then
                ' Keeps the designer's font name, size, bold, italic and underline state in step
                ' with the values being applied.
                m_Designer.ChangeReportFont(FontName, FontSize)
                m_Designer.QueryReportFontStyle(FontStyle.Bold, FontBold)
                m_Designer.QueryReportFontStyle(FontStyle.Italic, FontItalic)
                m_Designer.QueryReportFontStyle(FontStyle.Underline, FontUnderline)
            End If

            ' The bits follow System.Drawing.FontStyle: Bold 1, Italic 2, Underline 4, Strikeout
            ' 8. For example, bold and underline give 1 Or 4 = 5.
            Dim StyleNumber As Integer = 0
            If FontBold Then StyleNumber = 1
            If FontItalic Then StyleNumber = StyleNumber Or 2
            If FontUnderline Then StyleNumber = StyleNumber Or 4
            If FontStrikeout Then StyleNumber = StyleNumber Or 8
            Dim fontStyleValue As System.Drawing.FontStyle = CType(StyleNumber, System.Drawing.FontStyle)

            If TypeOf Control Is GrapeCity.ActiveReports.SectionReportModel.Label Then
                CType(Control, GrapeCity.ActiveReports.SectionReportModel.Label).Font = New System.Drawing.Font(FontName, FontSize, fontStyleValue)
            ElseIf TypeOf Control Is GrapeCity.ActiveReports.SectionReportModel.TextBox Then
                CType(Control, GrapeCity.ActiveReports.SectionReportModel.TextBox).Font = New System.Drawing.Font(FontName, FontSize, fontStyleValue)
            ElseIf TypeOf Control Is GrapeCity.ActiveReports.SectionReportModel.CheckBox Then
                With CType(Control, GrapeCity.ActiveReports.SectionReportModel.CheckBox)
                    ' For checkboxes a size of -1 means keep the checkbox's current font size.
                    If FontSize = -1 Then FontSize = .Font.Size
                    .Font = New System.Drawing.Font(FontName, FontSize, fontStyleValue)
                End With
            End If
        End Sub
    End Class
End Namespace
