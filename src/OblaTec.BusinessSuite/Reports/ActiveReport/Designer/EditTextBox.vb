' Presents an ActiveReports section-report TextBox as editable business properties in the report
' designer. OnCreate registers the properties and their pick lists. SetControl then copies the
' control's current values into them while m_IgnorePropertyChange is set, so that loading does not
' write values back. After that, OnPropertyChanged pushes each edited value onto the control.
' UpdateSummaryGroup and UpdateSummaryDistinctField keep the group and distinct-field properties
' in line with the chosen summary type and function. Edits have no effect until SetControl has
' assigned m_Control.
Imports OblaTec.BusinessSuite.Reports.ActiveReport.Designer
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Tools
Imports GrapeCity.ActiveReports.Drawing
Imports GrapeCity.ActiveReports.SectionReportModel
Imports System.Drawing

Namespace Reports.ActiveReport.Designer

    Friend Class EditTextBox
        Inherits EditBase


        ''' <summary>
        ''' The TextBox being edited. It stays Nothing until SetControl assigns it, and every write
        ''' in OnPropertyChanged goes to this instance.
        ''' </summary>
        Private WithEvents m_Control As TextBox = Nothing

        Public Sub New()
            MyBase.New()
        End Sub

        ''' <summary>
        ''' The base creation runs first, followed by the shared alignment, padding and font
        ''' helpers, and then the text-box properties. SetControl and OnPropertyChanged look these
        ''' properties up by name, so each name they use must match one registered here or by the
        ''' base.
        ''' </summary>
        Protected Overrides Sub OnCreate()
            MyBase.OnCreate()

            AddAlignment()
            AddVerticalAlignment()
            AddPadding()
            AddFontProperties()

            AddAlignmentJustifyDetails()

            Properties.Add("BackColor", BusinessProperty.BusinessPropertyDataTypeEnum.tColor)
            Properties.Add("CharacterSpacing", BusinessProperty.BusinessPropertyDataTypeEnum.tInteger)
            Properties.Add("LineSpacing", BusinessProperty.BusinessPropertyDataTypeEnum.tInteger)
            Properties.Add("OutputFormat", BusinessProperty.BusinessPropertyDataTypeEnum.tString, False)
            Properties.Add("MultiLine", BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean)
            Properties.Add("WordWrap", BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean)
            Properties.Add("CanGrow", BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean)
            Properties.Add("CanShrink", BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean)
            Properties.Add("Caption", BusinessProperty.BusinessPropertyDataTypeEnum.tString)
            Properties.Add("DefaultStyle", BusinessProperty.BusinessPropertyDataTypeEnum.tString)
            Properties.Add("CurrentStyle", BusinessProperty.BusinessPropertyDataTypeEnum.tString)
            Properties.Add("Hyperlink", BusinessProperty.BusinessPropertyDataTypeEnum.tString)
            Properties.Add("DistinctField", BusinessProperty.BusinessPropertyDataTypeEnum.tString)
            Properties.Add("SummaryGroup", BusinessProperty.BusinessPropertyDataTypeEnum.tString)

            ' The summary function list is keyed by SummaryFunc value and Sum is preselected. The
            ' property is an Integer, so SetControl stores CInt of the control's enum. The
            ' D-prefixed entries are the ones for which UpdateSummaryDistinctField leaves
            ' DistinctField editable.
            Dim FunctionItems As New ListItems
            FunctionItems.Add(SummaryFunc.Sum, "Sum")
            FunctionItems.Add(SummaryFunc.Avg, "Avg")
            FunctionItems.Add(SummaryFunc.Count, "Count")
            FunctionItems.Add(SummaryFunc.Min, "Min")
            FunctionItems.Add(SummaryFunc.Max, "Max")
            FunctionItems.Add(SummaryFunc.Var, "Var")
            FunctionItems.Add(SummaryFunc.VarP, "VarP")
            FunctionItems.Add(SummaryFunc.StdDev, "StdDev")
            FunctionItems.Add(SummaryFunc.StdDevP, "StdDevP")
            FunctionItems.Add(SummaryFunc.DSum, "DSum")
            FunctionItems.Add(SummaryFunc.DAvg, "DAvg")
            FunctionItems.Add(SummaryFunc.DCount, "DCount")
            FunctionItems.Add(SummaryFunc.DVar, "DVar")
            FunctionItems.Add(SummaryFunc.DVarP, "DVarP")
            FunctionItems.Add(SummaryFunc.DStdDev, "DStdDev")
            FunctionItems.Add(SummaryFunc.DStdDevP, "DStdDevP")
            FunctionItems(SummaryFunc.Sum).Selected = True
            Properties.Add("SummaryFunc", BusinessProperty.BusinessPropertyDataTypeEnum.tInteger)
            Properties("SummaryFunc").ListItems = FunctionItems

            ' The None entry has an empty caption, so a control without a running summary shows a
            ' blank choice.
            Dim RunningItems As New ListItems
            RunningItems.Add(SummaryRunning.None, "")
            RunningItems.Add(SummaryRunning.Group, "Group")
            RunningItems.Add(SummaryRunning.All, "All")
            RunningItems(SummaryRunning.None).Selected = True
            Properties.Add("SummaryRunning", BusinessProperty.BusinessPropertyDataTypeEnum.tInteger)
            Properties("SummaryRunning").ListItems = RunningItems

            ' SubTotal and PageCount are the only types for which UpdateSummaryGroup keeps
            ' SummaryGroup editable; every other type clears it.
            Dim TypeItems As New ListItems
            TypeItems.Add(SummaryType.None, "")
            TypeItems.Add(SummaryType.GrandTotal, "GrandTotal")
            TypeItems.Add(SummaryType.PageTotal, "PageTotal")
            TypeItems.Add(SummaryType.SubTotal, "SubTotal")
            TypeItems.Add(SummaryType.PageCount, "PageCount")
            TypeItems(SummaryType.None).Selected = True
            Properties.Add("SummaryType", BusinessProperty.BusinessPropertyDataTypeEnum.tInteger)
            Properties("SummaryType").ListItems = TypeItems
        End Sub

        ''' <summary>
        ''' Loads the control's state into the properties. The Try/Finally resets
        ''' m_IgnorePropertyChange even if a read throws; a flag left stuck at True would make
        ''' OnPropertyChanged silently drop every later edit. Style-related properties become
        ''' read-only when the designer does not allow custom styles.
        ''' </summary>
        Friend Overrides Sub SetControl(ByVal Control As Object)
            m_Type = Type.Control
            MyBase.SetControl(Control)

            Try
                m_IgnorePropertyChange = True

                m_Control = Control

                Properties("BackColor").ManagedValue = m_Control.BackColor
                Properties("BackColor").ReadOnly = Not m_Designer.CustomStylesAllowed
                Properties("Alignment").ManagedValue = CInt(m_Control.Alignment)
                Properties("Alignment").ReadOnly = Not m_Designer.CustomStylesAllowed
                Properties("VerticalAlignment").ManagedValue = CInt(m_Control.VerticalAlignment)
                Properties("VerticalAlignment").ReadOnly = Not m_Designer.CustomStylesAllowed

                With Properties("TextJustify")
                    .ManagedValue = CInt(m_Control.TextJustify)
                    ' TextJustify is editable only while Alignment is Justify. The Alignment case
                    ' in OnPropertyChanged re-evaluates this after each change.
                    .ReadOnly = m_Control.Alignment <> TextAlignment.Justify
                End With

                SetPaddingProperties(m_Control.Padding)
                SetFontProperties(m_Control.Font, m_Control.ForeColor, Not m_Designer.CustomStylesAllowed)

                Properties("CharacterSpacing").ManagedValue = m_Control.CharacterSpacing
                Properties("LineSpacing").ManagedValue = m_Control.LineSpacing

                ' The format list is rebuilt on every bind because its choices depend on the data
                ' type of the control's DataField.
                Properties("OutputFormat").ListItems = GetOutputFormatsListItems()
                Properties("OutputFormat").ManagedValue = m_Control.OutputFormat

                Properties("MultiLine").ManagedValue = m_Control.MultiLine
                ' WordWrap can be edited only when MultiLine is on. The MultiLine case in
                ' OnPropertyChanged keeps this lock in sync.
                Properties("WordWrap").ReadOnly = Not m_Control.MultiLine
                If m_Control.WordWrap Then
                    Properties("WordWrap").ManagedValue = m_Control.WordWrap
                Else
                    Properties("WordWrap").ManagedValue = False
                End If

                Properties("CanGrow").ManagedValue = m_Control.CanGrow
                Properties("CanShrink").ManagedValue = m_Control.CanShrink

                Properties("Caption").ManagedValue = m_Control.Text

                If m_Designer IsNot Nothing Then
                    Properties("DefaultStyle").ListItems = m_Designer.GetStyleClasses()
                End If
                Properties("DefaultStyle").ManagedValue = m_Control.ClassName
                Properties("CurrentStyle").ManagedValue = m_Control.Style
                Properties("CurrentStyle").ReadOnly = Not m_Designer.CustomStylesAllowed

                Properties("Hyperlink").ManagedValue = m_Control.HyperLink

                Properties("SummaryFunc").ManagedValue = CInt(m_Control.SummaryFunc)
                Properties("SummaryType").ManagedValue = CInt(m_Control.SummaryType)
                Properties("SummaryRunning").ManagedValue = CInt(m_Control.SummaryRunning)
                ' The group list reflects the report's group headers at bind time.
                ' UpdateSummaryGroup may then clear the control's own SummaryGroup if the summary
                ' type is not SubTotal or PageCount.
                Properties("SummaryGroup").ListItems = GetGroupHeaders(m_Designer)
                UpdateSummaryGroup()
                Properties("DistinctField").ListItems = GetDataFields()
                UpdateSummaryDistinctField()
            Finally
                m_IgnorePropertyChange = False
            End Try
        End Sub

        ''' <summary>
        ''' Dispatches on the property name and writes the new value onto the control. Nothing
        ''' happens during SetControl or before a control is bound, and the base handler is reached
        ''' only in the handled case.
        ''' </summary>
        Protected Overrides Sub OnPropertyChanged(ByVal sender As BusinessProperty, ByVal OldValue As Object)
            If Not m_IgnorePropertyChange AndAlso m_Control IsNot Nothing Then

                Select Case sender.Name
                    ' Refreshes the output format list from the control's current DataField and
                    ' re-reads the control's format, since the offered formats depend on the
                    ' field's data type.
                    Case "ControlPropertyName"
                        Properties("OutputFormat").ListItems = GetOutputFormatsListItems()
                        Properties("OutputFormat").ManagedValue = m_Control.OutputFormat

                    Case "Alignment"
                        ' The stored Integer is narrowed through Byte to the enum, so a value
                        ' outside 0 to 255 would raise an overflow from CByte.
                        m_Control.Alignment = CType(CByte(CInt(sender.Value)), TextAlignment)
                        Properties("TextJustify").ReadOnly = m_Control.Alignment <> TextAlignment.Justify

                    Case "VerticalAlignment"
                        m_Control.VerticalAlignment = CType(CByte(CInt(sender.Value)), VerticalTextAlignment)

                    ' Any single padding part triggers SetPadding, which applies the padding to
                    ' the control as a whole.
                    Case "PaddingAll", "PaddingLeft", "PaddingTop", "PaddingRight", "PaddingBottom"
                        SetPadding(m_Control)

                    Case "BackColor" : m_Control.BackColor = sender.Value
                    Case "FontColor" : m_Control.ForeColor = sender.Value

                    ' Any font part triggers SetFont, so one property change rebuilds the
                    ' control's font.
                    Case "FontName", "FontSize", "FontBold", "FontItalic", "FontUnderline", "FontStrikeout" : SetFont(m_Control)

                    Case "CharacterSpacing" : m_Control.CharacterSpacing = CInt(sender.Value)
                    Case "LineSpacing" : m_Control.LineSpacing = CInt(sender.Value)
                    Case "TextJustify" : m_Control.TextJustify = CType(CByte(CInt(sender.Value)), TextJustify)
                    Case "OutputFormat" : m_Control.OutputFormat = sender.Value

                    Case "CanGrow" : m_Control.CanGrow = sender.Value
                    Case "CanShrink" : m_Control.CanShrink = sender.Value

                    Case "MultiLine"
                        m_Control.MultiLine = sender.Value
                        Properties("WordWrap").ReadOnly = Not m_Control.MultiLine

                    Case "WordWrap" : m_Control.WordWrap = sender.Value

                    Case "Caption" : m_Control.Text = sender.Value
                    ' The control's class name is set first, because ApplyStyle is then called
                    ' with the control's new ClassName.
                    Case "DefaultStyle"
                        m_Control.ClassName = sender.Value
                        If m_Designer IsNot Nothing Then m_Designer.ApplyStyle(m_Control.ClassName)
                    Case "CurrentStyle" : m_Control.Style = sender.Value
                    Case "Hyperlink" : m_Control.HyperLink = sender.Value

                    Case "DistinctField" : m_Control.DistinctField = sender.Value
                    ' After the function changes, the distinct field is re-evaluated. For example,
                    ' switching from DSum to Sum clears the control's DistinctField to an empty
                    ' string and locks the property.
                    Case "SummaryFunc"
                        m_Control.SummaryFunc = sender.Value
                        UpdateSummaryDistinctField()
                    Case "SummaryGroup" : m_Control.SummaryGroup = sender.Value
                    Case "SummaryRunning" : m_Control.SummaryRunning = sender.Value
                    Case "SummaryType" : m_Control.SummaryType = sender.Value
                        ' This still belongs to the SummaryType case. For example, switching from
                        ' SubTotal to GrandTotal clears the control's SummaryGroup and locks the
                        ' property.
                        UpdateSummaryGroup()
                End Select


                MyBase.OnPropertyChanged(sender, OldValue)
            End If
        End Sub

        Protected Overrides Sub OnLayout()
            MyBase.OnLayout()

            ' Runs after the base layout so the caption-specific setup is applied on top of it.
            ConfigureCaptionControl("Caption")
        End Sub

        ''' <summary>
        ''' The property is unlocked first, so moving back to SubTotal or PageCount makes it
        ''' editable again. For every other type the control's SummaryGroup is also blanked, not
        ''' just the displayed value. The method writes to the control directly instead of relying
        ''' on property-change handling.
        ''' </summary>
        Private Sub UpdateSummaryGroup()
            Properties("SummaryGroup").ReadOnly = False

            Select Case m_Control.SummaryType
                Case SummaryType.SubTotal, SummaryType.PageCount
                    Properties("SummaryGroup").ManagedValue = m_Control.SummaryGroup
                Case Else
                    m_Control.SummaryGroup = ""
                    Properties("SummaryGroup").ManagedValue = m_Control.SummaryGroup
                    Properties("SummaryGroup").ReadOnly = True
            End Select
        End Sub

        ''' <summary>
        ''' Follows the same pattern as UpdateSummaryGroup, keyed on the summary function. Only the
        ''' seven distinct-value functions keep a DistinctField. Any other function blanks it on the
        ''' control and locks the property.
        ''' </summary>
        Private Sub UpdateSummaryDistinctField()
            Properties("DistinctField").ReadOnly = False

            Select Case m_Control.SummaryFunc
                Case SummaryFunc.DSum, SummaryFunc.DAvg, SummaryFunc.DCount, SummaryFunc.DVar, SummaryFunc.DVarP, SummaryFunc.DStdDev, SummaryFunc.DStdDevP
                    Properties("DistinctField").ManagedValue = m_Control.DistinctField
                Case Else
                    m_Control.DistinctField = ""
                    Properties("DistinctField").ManagedValue = m_Control.DistinctField
                    Properties("DistinctField").ReadOnly = True
            End Select
        End Sub

        ''' <summary>
        ''' Builds the list of group choices. The first entry is empty and preselected, and each
        ''' GroupHeader section follows in the report's section order, with its name as both key and
        ''' caption. When Designer is Nothing, the list holds only the empty entry.
        ''' </summary>
        Friend Shared Function GetGroupHeaders(Designer As Designer) As ListItems
            Dim GroupItems As New ListItems(False)
            GroupItems.Add("", "")

            If Designer IsNot Nothing Then
                Dim Report As GrapeCity.ActiveReports.SectionReport = Designer.InnerDesigner.Report
                For i As Integer = 0 To Report.Sections.Count - 1
                    If TypeOf (Report.Sections(i)) Is GroupHeader Then
                        Dim Name As String = Report.Sections(i).Name
                        GroupItems.Add(Name, Name)
                    End If
                Next
            End If
            GroupItems(0).Selected = True
            Return GroupItems
        End Function

        ''' <summary>
        ''' Builds the output format choices from the DataField's data type. The list always starts
        ''' with a preselected empty entry. With no designer, no DataField, or a type not listed
        ''' below, only that entry is returned.
        ''' </summary>
        Private Function GetOutputFormatsListItems() As ListItems
            Dim TheLook As New ListItems(False)
            TheLook.Add("", "")

            If m_Designer IsNot Nothing AndAlso m_Control.DataField <> "" Then
                Select Case m_Designer.GetDataType(m_Control.DataField)

                    ' Boolean fields add three display pairs, for a total of four entries.
                    Case Global.OblaTec.BW2Global.DataTypeEnum.tBoolean
                        TheLook.Add("True/False", "True/False")
                        TheLook.Add("Yes/No", "Yes/No")
                        TheLook.Add("On/Off", "On/Off")

                    ' Date fields add two custom patterns and seven named formats, for a total of
                    ' ten entries.
                    Case Global.OblaTec.BW2Global.DataTypeEnum.tDate
                        TheLook.Add("ddd dd.MM.yyyy", "ddd dd.MM.yyyy")
                        TheLook.Add("ddd dd.MM.yyyy HH:mm", "ddd dd.MM.yyyy HH:mm")

                        TheLook.Add("Short Date", "Short Date")
                        TheLook.Add("Medium Date", "Medium Date")
                        TheLook.Add("Long Date", "Long Date")
                        TheLook.Add("General Date", "General Date")

                        TheLook.Add("Short Time", "Short Time")
                        TheLook.Add("Medium Time", "Medium Time")
                        TheLook.Add("Long Time", "Long Time")

                    ' All numeric types share one list: two custom patterns and six named formats.
                    ' A Decimal field therefore gets nine entries.
                    Case Global.OblaTec.BW2Global.DataTypeEnum.tInteger,
                        Global.OblaTec.BW2Global.DataTypeEnum.tLong,
                        Global.OblaTec.BW2Global.DataTypeEnum.tDecimal,
                        Global.OblaTec.BW2Global.DataTypeEnum.tShort,
                        Global.OblaTec.BW2Global.DataTypeEnum.tDouble,
                        Global.OblaTec.BW2Global.DataTypeEnum.tByte

                        TheLook.Add("#,##0.##", "#,##0.##")
                        TheLook.Add("#,##0.00", "#,##0.00")

                        TheLook.Add("General Number", "General Number")
                        TheLook.Add("Currency", "Currency")
                        TheLook.Add("Fixed", "Fixed")
                        TheLook.Add("Standard", "Standard")
                        TheLook.Add("Percent", "Percent")
                        TheLook.Add("Scientific", "Scientific")

                End Select
            End If
            ' The leading empty entry is preselected, so the list's default choice is no format.
            TheLook(0).Selected = True

            Return TheLook
        End Function

    End Class
End Namespace
