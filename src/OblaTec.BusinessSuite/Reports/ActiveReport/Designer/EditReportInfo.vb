' Edits a report-info control in the report designer through a property grid. OnCreate registers
' the editable properties, SetControl copies the bound control's current values into them while
' change handling is suppressed, and OnPropertyChanged writes each edited value back to the
' control before passing the change to the base class. Style-related properties become read-only
' when the designer disallows custom styles, and WordWrap is editable only while MultiLine is on.
' Two list builders supply the choices for the summary group (group header section names) and for
' output format strings.
Imports OblaTec.BW2Browser.Infos
Imports OblaTec.BW2Browser.ExtendedControls
Imports OblaTec.BW2Browser.BusinessObjects

Imports GrapeCity.ActiveReports

Namespace Reports.ActiveReport.Designer
    Friend Class EditReportInfo
        Inherits EditBase

        ''' <summary>
        ''' Control currently being edited; it stays Nothing until SetControl runs, and
        ''' OnPropertyChanged does nothing while it is Nothing.
        ''' </summary>
        Private WithEvents m_Control As GrapeCity.ActiveReports.SectionReportModel.ReportInfo = Nothing

        Protected Overrides Sub OnCreate()

            ' Base properties are registered first, so the entries below are appended after them.
            MyBase.OnCreate()

            AddAlignment()
            AddVerticalAlignment()
            AddFontProperties()
            Properties.Add("BackColor", BusinessProperty.BusinessPropertyDataTypeEnum.tColor, True, PropertyInfo.ContentType.ctNormal, 0)

            ' OutputFormat is the only property added here with False as the third argument; its
            ' choice list is filled later in SetControl.
            Properties.Add("OutputFormat", BusinessProperty.BusinessPropertyDataTypeEnum.tString, False, PropertyInfo.ContentType.ctNormal, 0)
            Properties.Add("MultiLine", BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean, True, PropertyInfo.ContentType.ctNormal, 0)
            Properties.Add("WordWrap", BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean, True, PropertyInfo.ContentType.ctNormal, 0)
            Properties.Add("CanGrow", BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean, True, PropertyInfo.ContentType.ctNormal, 0)
            Properties.Add("CanShrink", BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean, True, PropertyInfo.ContentType.ctNormal, 0)
            Properties.Add("DefaultStyle", BusinessProperty.BusinessPropertyDataTypeEnum.tString, True, PropertyInfo.ContentType.ctNormal, 0)
            Properties.Add("CurrentStyle", BusinessProperty.BusinessPropertyDataTypeEnum.tString, True, PropertyInfo.ContentType.ctNormal, 0)
            Properties.Add("SummaryGroup", BusinessProperty.BusinessPropertyDataTypeEnum.tString, True, PropertyInfo.ContentType.ctNormal, 0)

            ' Keys 0, 1 and 2 map to blank, Group and All, and the blank entry is preselected as
            ' the default.
            Dim SummaryItems As New OblaTec.BW2Browser.Tools.ListItems(True)
            SummaryItems.Add(0, "")
            SummaryItems.Add(1, "Group")
            SummaryItems.Add(2, "All")
            SummaryItems.Item(0).Selected = True
            ' The selected key is assigned straight to the control's SummaryRunning in
            ' OnPropertyChanged, so each key must be a value that property accepts.
            Properties.Add("SummaryRunning", BusinessProperty.BusinessPropertyDataTypeEnum.tInteger, True, PropertyInfo.ContentType.ctNormal, 0)
            Properties.Item("SummaryRunning").ListItems = SummaryItems

        End Sub

        Friend Overrides Sub SetControl(ByVal Control As Object)

            m_Type = Type.Control

            MyBase.SetControl(Control)

            Try
                ' While this flag is set, the ManagedValue assignments below do not write back to
                ' the control; the Finally block clears it even if loading throws.
                m_IgnorePropertyChange = True

                ' The Object argument is converted to the ReportInfo field at run time, so any
                ' other control type raises an InvalidCastException here.
                m_Control = Control

                Properties.Item("BackColor").ManagedValue = m_Control.BackColor
                Properties.Item("BackColor").ReadOnly = Not m_Designer.CustomStylesAllowed
                ' Enums are stored as integers; OnPropertyChanged converts them back through
                ' CByte, so a stored 2 becomes the alignment member whose underlying value is 2.
                Properties.Item("Alignment").ManagedValue = CInt(m_Control.Alignment)
                Properties.Item("Alignment").ReadOnly = Not m_Designer.CustomStylesAllowed
                Properties.Item("VerticalAlignment").ManagedValue = CInt(m_Control.VerticalAlignment)
                Properties.Item("VerticalAlignment").ReadOnly = Not m_Designer.CustomStylesAllowed

                SetFontProperties(m_Control.Font, m_Control.ForeColor, Not m_Designer.CustomStylesAllowed)

                ' The format list is attached before the value is set, and it is rebuilt on every
                ' SetControl call.
                Properties.Item("OutputFormat").ListItems = GetOutputFormatsListItems()
                Properties.Item("OutputFormat").ManagedValue = m_Control.FormatString
                Properties.Item("MultiLine").ManagedValue = m_Control.MultiLine
                ' WordWrap follows MultiLine: editable only when MultiLine is true, the same rule
                ' reapplied when MultiLine changes.
                Properties.Item("WordWrap").ReadOnly = Not m_Control.MultiLine
                If m_Control.WordWrap = True Then
                    Properties.Item("WordWrap").ManagedValue = m_Control.WordWrap
                Else
                    Properties.Item("WordWrap").ManagedValue = False
                End If
                Properties.Item("CanGrow").ManagedValue = m_Control.CanGrow
                Properties.Item("CanShrink").ManagedValue = m_Control.CanShrink
                ' Style classes are loaded only when a designer is attached; otherwise the list is
                ' left as it was.
                If Not m_Designer Is Nothing Then Properties.Item("DefaultStyle").ListItems = m_Designer.GetStyleClasses()
                Properties.Item("DefaultStyle").ManagedValue = m_Control.ClassName
                Properties.Item("CurrentStyle").ManagedValue = m_Control.Style
                Properties.Item("CurrentStyle").ReadOnly = Not m_Designer.CustomStylesAllowed
                Properties.Item("SummaryRunning").ManagedValue = CInt(m_Control.SummaryRunning)
                ' Group names are read from the report's current sections each time, so headers
                ' added since the last call appear.
                Properties.Item("SummaryGroup").ListItems = GetGroupHeaders(m_Designer)
                Properties.Item("SummaryGroup").ManagedValue = m_Control.SummaryGroup

            Finally
                m_IgnorePropertyChange = False
            End Try

        End Sub

        Protected Overrides Sub OnPropertyChanged(ByVal sender As OblaTec.BW2Browser.BusinessObjects.BusinessProperty, ByVal OldValue As Object)

            ' Changes raised while SetControl is loading values are ignored.
            If m_IgnorePropertyChange Then Exit Sub
            If m_Control Is Nothing Then Exit Sub

            Select Case sender.Name
                Case "Alignment"
                    ' The value passes through CInt then CByte, so anything above 255 raises an
                    ' OverflowException before the cast to the enum.
                    m_Control.Alignment = CType(CByte(CInt(sender.Value)), GrapeCity.ActiveReports.Drawing.TextAlignment)
                Case "VerticalAlignment"
                    m_Control.VerticalAlignment = CType(CByte(CInt(sender.Value)), GrapeCity.ActiveReports.Drawing.VerticalTextAlignment)
                Case "BackColor"
                    m_Control.BackColor = sender.Value
                Case "FontColor"
                    m_Control.ForeColor = sender.Value
                ' All six font sub-properties route to a single SetFont call with the control.
                Case "FontName", "FontSize", "FontBold", "FontItalic", "FontUnderline", "FontStrikeout"
                    SetFont(m_Control)
                Case "OutputFormat"
                    m_Control.FormatString = sender.Value
                Case "CanGrow"
                    m_Control.CanGrow = sender.Value
                Case "CanShrink"
                    m_Control.CanShrink = sender.Value
                Case "MultiLine"
                    m_Control.MultiLine = (sender.Value)
                    ' Only WordWrap's editability changes here; its stored value is kept as it
                    ' was.
                    Properties.Item("WordWrap").ReadOnly = Not m_Control.MultiLine
                Case "WordWrap"
                    m_Control.WordWrap = sender.Value
                Case "DefaultStyle"
                    m_Control.ClassName = sender.Value
                    ' After the class name is stored, the designer is asked to apply that style
                    ' when one is attached.
                    If Not m_Designer Is Nothing Then m_Designer.ApplyStyle(m_Control.ClassName)
                Case "CurrentStyle"
                    m_Control.Style = sender.Value
                Case "SummaryGroup"
                    m_Control.SummaryGroup = sender.Value
                Case "SummaryRunning"
                    m_Control.SummaryRunning = CType(sender.Value, Integer)
            End Select
            ' The base handler runs only after the control has been updated, and not at all when
            ' either early exit above is taken.
            MyBase.OnPropertyChanged(sender, OldValue)

        End Sub

        ''' <summary>
        ''' Returns a blank entry followed by the name of each GroupHeader section in section order,
        ''' with the name used as both key and text. For sections PageHeader, GroupHeader1, Detail
        ''' and GroupFooter1 the result is blank and GroupHeader1; a null designer yields only the
        ''' blank entry.
        ''' </summary>
        Friend Shared Function GetGroupHeaders(ByVal Designer As Designer) As OblaTec.BW2Browser.Tools.ListItems
            Dim Results As New OblaTec.BW2Browser.Tools.ListItems(False)
            Results.Add("", "")
            If Designer Is Nothing = False Then
                Dim Report As GrapeCity.ActiveReports.SectionReport = Designer.InnerDesigner.Report
                For i As Integer = 0 To Report.Sections.Count - 1
                    If TypeOf Report.Sections(i) Is GrapeCity.ActiveReports.SectionReportModel.GroupHeader Then
                        Dim Name As String = Report.Sections(i).Name
                        Results.Add(Name, Name)
                    End If
                Next
            End If
            ' The blank entry is preselected, so no group is chosen by default.
            Results.Item(0).Selected = True
            Return Results
        End Function

        ''' <summary>
        ''' Builds a fixed list of format strings with identical key and text, blank first; braces
        ''' hold placeholders, and the text after the colon in RunDateTime is a .NET date pattern
        ''' such as M/d/yyyy.
        ''' </summary>
        Private Function GetOutputFormatsListItems() As OblaTec.BW2Browser.Tools.ListItems
            Dim Results As New OblaTec.BW2Browser.Tools.ListItems(False)
            Results.Add("", "")
            Results.Add("Page {PageNumber} of {PageCount} on {RunDateTime}", "Page {PageNumber} of {PageCount} on {RunDateTime}")
            Results.Add("Page {PageNumber} of {PageCount}", "Page {PageNumber} of {PageCount}")
            Results.Add("{RunDateTime:}", "{RunDateTime:}")
            Results.Add("{RunDateTime:M/d}", "{RunDateTime:M/d}")
            Results.Add("{RunDateTime:M/d/yy}", "{RunDateTime:M/d/yy}")
            Results.Add("{RunDateTime:M/d/yyyy}", "{RunDateTime:M/d/yyyy}")
            Results.Add("{RunDateTime:MM/dd/yy}", "{RunDateTime:MM/dd/yy}")
            Results.Add("{RunDateTime:MM/dd/yyyy}", "{RunDateTime:MM/dd/yyyy}")
            Results.Add("{RunDateTime:d-MMM}", "{RunDateTime:d-MMM}")
            Results.Add("{RunDateTime:d-MMM-yy}", "{RunDateTime:d-MMM-yy}")
            Results.Add("{RunDateTime:d-MMM-yyyy}", "{RunDateTime:d-MMM-yyyy}")
            Results.Add("{RunDateTime:dd-MMM-yy}", "{RunDateTime:dd-MMM-yy}")
            Results.Add("{RunDateTime:dd-MMM-yyyy}", "{RunDateTime:dd-MMM-yyyy}")
            Results.Add("{RunDateTime:MMM-yy}", "{RunDateTime:MMM-yy}")
            Results.Add("{RunDateTime:MMM-yyyy}", "{RunDateTime:MMM-yyyy}")
            Results.Add("{RunDateTime:MMMM-yy}", "{RunDateTime:MMMM-yy}")
            Results.Add("{RunDateTime:MMMM-yyyy}", "{RunDateTime:MMMM-yyyy}")
            Results.Add("{RunDateTime:MMMM d, yyyy}", "{RunDateTime:MMMM d, yyyy}")
            Results.Add("{RunDateTime:M/d/yy h:mm tt}", "{RunDateTime:M/d/yy h:mm tt}")
            Results.Add("{RunDateTime:M/d/yyyy h:mm tt}", "{RunDateTime:M/d/yyyy h:mm tt}")
            Results.Add("{RunDateTime:M/d/yy h:mm}", "{RunDateTime:M/d/yy h:mm}")
            Results.Add("{RunDateTime:M/d/yyyy h:mm}", "{RunDateTime:M/d/yyyy h:mm}")
            ' The blank entry is preselected, so no format is chosen by default.
            Results.Item(0).Selected = True
            Return Results
        End Function

    End Class
End Namespace
