' Three designer editors bind ActiveReports section-report controls (a cross-section line, a
' subreport and a chart) to named property sets that a designer edits. Each editor declares its
' properties in OnCreate, and SetControl then casts the bound object and copies its values into
' those properties while m_IgnorePropertyChange is raised, so the load does not echo back. Later
' edits arrive in OnPropertyChanged, which writes them to the control or, for values the control
' cannot hold, to m_Designer.m_SpecialSettings keyed by the control's name. The subreport editor
' also keeps a filter definition as an XML string and grows it from menu commands by inserting
' fixed Filter templates through plain string search.
Option Strict On

Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Forms
Imports OblaTec.BW2Browser.Infos
Imports OblaTec.BW2Browser.Tools
Imports OblaTec.BW2Browser.Wizzard
Imports Nortavex.BW2Client.Extensions.DocumentViewer
Imports Nortavex.Reporting
Imports Nortavex.Search
Imports Nortavex.Shared
Imports Nortavex.Controls
Imports OblaTec.Controls
Imports OblaTec.BusinessSuite.Reports.ActiveReport.Designer
Imports System.ComponentModel

Namespace Reports.ActiveReport.Designer

    ''' <summary>
    ''' Only line color, style and weight are written back to the control in OnPropertyChanged. Any
    ''' other property name, including the four coordinates, falls through the Select and reaches
    ''' only the base handler.
    ''' </summary>
    Friend Class EditCrossSectionLine
        Inherits EditBase

        Private m_Control As GrapeCity.ActiveReports.SectionReportModel.CrossSectionLine = Nothing

        Protected Overrides Sub OnCreate()
            MyBase.OnCreate()
            ' SetControl later reads LineColor, LineStyle and LineWeight by name, so this call has
            ' to create them before any control is bound.
            Me.AddLineSettings("")

            ' The coordinates are integer properties filled from the line's Start and End points
            ' after they pass through ValidateUnit.
            Me.Properties.Add("StartX", BusinessProperty.BusinessPropertyDataTypeEnum.tInteger, True, PropertyInfo.ContentType.ctNormal, 0)
            Me.Properties.Add("StartY", BusinessProperty.BusinessPropertyDataTypeEnum.tInteger, True, PropertyInfo.ContentType.ctNormal, 0)
            Me.Properties.Add("EndX", BusinessProperty.BusinessPropertyDataTypeEnum.tInteger, True, PropertyInfo.ContentType.ctNormal, 0)
            Me.Properties.Add("EndY", BusinessProperty.BusinessPropertyDataTypeEnum.tInteger, True, PropertyInfo.ContentType.ctNormal, 0)
        End Sub

        Friend Overrides Sub SetControl(Control As Object)
            ' The type is set before the base call. EditSubReport repeats the same pattern and
            ' then switches the type to SpecialControl afterwards.
            m_Type = Type.Control
            MyBase.SetControl(Control)

            Try
                ' While this flag is set, OnPropertyChanged ignores the assignments below, so
                ' loading values does not write them straight back into the control. The Finally
                ' block clears the flag even when the cast or a read throws.
                m_IgnorePropertyChange = True
                ' The cast throws if the object is not a CrossSectionLine. In that case m_Control
                ' keeps its previous value.
                m_Control = CType(Control, GrapeCity.ActiveReports.SectionReportModel.CrossSectionLine)
                Me.Properties.Item("LineColor").ManagedValue = m_Control.LineColor
                ' The enum is stored as an Integer, and OnPropertyChanged casts it back to
                ' LineStyle.
                Me.Properties.Item("LineStyle").ManagedValue = CInt(m_Control.LineStyle)
                Me.Properties.Item("LineWeight").ManagedValue = m_Control.LineWeight

                Me.Properties.Item("StartX").ManagedValue = Me.ValidateUnit(m_Control.Start.X)
                Me.Properties.Item("StartY").ManagedValue = Me.ValidateUnit(m_Control.Start.Y)
                Me.Properties.Item("EndX").ManagedValue = Me.ValidateUnit(m_Control.End.X)
                Me.Properties.Item("EndY").ManagedValue = Me.ValidateUnit(m_Control.End.Y)

            Finally
                m_IgnorePropertyChange = False
            End Try
        End Sub

        Protected Overrides Sub OnPropertyChanged(sender As BusinessProperty, OldValue As Object)
            ' Nothing is applied until SetControl has bound a control and finished loading. In
            ' both of those cases the base handler is skipped as well.
            If Not m_IgnorePropertyChange Then
                If m_Control IsNot Nothing Then
                    Select Case sender.Name
                        Case "LineColor"
                            Me.m_Control.LineColor = CType(sender.Value, System.Drawing.Color)
                        Case "LineStyle"
                            Me.m_Control.LineStyle = CType(sender.Value, GrapeCity.ActiveReports.SectionReportModel.LineStyle)
                        Case "LineWeight"
                            ' The value is converted to Decimal first and then to Single. For
                            ' example, a stored 1.5 becomes 1.5F on the control.
                            Me.m_Control.LineWeight = CSng(CDec(sender.Value))
                    End Select
                    MyBase.OnPropertyChanged(sender, OldValue)
                End If
            End If
        End Sub

    End Class

    ''' <summary>
    ''' Only CanGrow, CanShrink, the report name and the data field live on the control itself.
    ''' GUID, restriction, filter XML, HideEmptyReport, CaptionKey and OptionKey are kept in the
    ''' designer's special settings under the control's name.
    ''' </summary>
    Friend Class EditSubReport
        Inherits EditBase

        Private m_Control As GrapeCity.ActiveReports.SectionReportModel.SubReport = Nothing

        Protected Overrides Sub OnCreate()
            MyBase.OnCreate()

            Me.Properties.Add("CanGrow", BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean, True, PropertyInfo.ContentType.ctNormal, 0)
            Me.Properties.Add("CanShrink", BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean, True, PropertyInfo.ContentType.ctNormal, 0)
            Me.Properties.Add("HideEmptyReport", BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean, True, PropertyInfo.ContentType.ctNormal, 0)

            ' The report is chosen by ID through a browse dialog identified by BrowseGUID, and the
            ' property holds the chosen GUID as a string.
            Dim prop As BusinessProperty = Me.Properties.Add("Report_GUID", BusinessProperty.BusinessPropertyDataTypeEnum.tID, True, PropertyInfo.ContentType.ctNormal, 0)
            prop.BrowseGUID = "5fec98ec-85fa-4316-a778-f99fd888d4fa"

            Me.Properties.Add("SubQueryPropName", BusinessProperty.BusinessPropertyDataTypeEnum.tString, True, PropertyInfo.ContentType.ctNormal, 0)
            Me.Properties.Add("SubQueryRestriction", BusinessProperty.BusinessPropertyDataTypeEnum.tString, True, PropertyInfo.ContentType.ctNormal, 0)

            Me.Properties.Add("FilterXML", BusinessProperty.BusinessPropertyDataTypeEnum.tString, True, PropertyInfo.ContentType.ctNormal, 0)
            Me.Properties.Add("CaptionKey", BusinessProperty.BusinessPropertyDataTypeEnum.tString, True, PropertyInfo.ContentType.ctNormal, 0)
            Me.Properties.Add("OptionKey", BusinessProperty.BusinessPropertyDataTypeEnum.tString, True, PropertyInfo.ContentType.ctNormal, 0)

            ' These keys must match the Case labels in OnMenuItemClickInternal, which turns each
            ' one into an inserted filter template.
            Me.Menus.Add("AddNormalFilterTag", "AddNormalFilterTag", "filter_new", "")
            Me.Menus.Add("AddExpandFilterTag", "AddExpandFilterTag", "filter_new", "")

        End Sub

        ''' <summary>
        ''' This adds the same two keys to a text editor's context menu and routes them to the same
        ''' handler as the property menus.
        ''' </summary>
        Private Sub OnConfigureContextMenu(editor As TextEditorControlBase)
            editor.AddSeparator()
            editor.AddContextMenuItem("AddNormalFilterTag", "AddNormalFilterTag", "", "filter_apply", AddressOf Me.OnMenuItemClickInternal)
            editor.AddContextMenuItem("AddExpandFilterTag", "AddExpandFilterTag", "", "filter_apply", AddressOf Me.OnMenuItemClickInternal)
        End Sub

        ''' <summary>
        ''' The base handling runs first, and the filter keys are then handled here.
        ''' </summary>
        Protected Overrides Sub OnMenuItemClickInternal(sender As MenuItem, Button As MouseButtons)
            MyBase.OnMenuItemClickInternal(sender, Button)

            Select Case sender.Key
                Case "AddNormalFilterTag"
                    Me.AddFilterTag(Me.GetNormalFilterTag())
                Case "AddExpandFilterTag"
                    Me.AddFilterTag(Me.GetExpandFilterTag())
            End Select
        End Sub


        Friend Overrides Sub SetControl(Control As Object)
            m_Type = Type.Control
            MyBase.SetControl(Control)
            ' The base SetControl still runs with the plain Control type. The special type is set
            ' only afterwards.
            m_Type = Type.SpecialControl
            Try
                m_IgnorePropertyChange = True
                Me.m_Control = CType(Control, GrapeCity.ActiveReports.SectionReportModel.SubReport)
                Me.Properties.Item("CanGrow").ManagedValue = m_Control.CanGrow
                Me.Properties.Item("CanShrink").ManagedValue = m_Control.CanShrink

                ' When nothing is stored, CType gives Nothing, and VB's = treats Nothing as equal
                ' to "", so the check below still works.
                Dim GUID As String = CType(Me.m_Designer.m_SpecialSettings.GetAdditionalPropertyValue(m_Control.Name, "Report_GUID"), String)

                ' If the control's ReportName still holds a GUID and no GUID is stored yet, the
                ' GUID moves into the special settings. ReportName is then replaced by the item's
                ' cached text. A failed lookup is swallowed and leaves the GUID in ReportName.
                If GUID = "" AndAlso StringFunctions.IsGUID(Me.m_Control.ReportName) Then
                    GUID = Me.m_Control.ReportName
                    Me.m_Designer.m_SpecialSettings.SetAdditionalPropertyValue(Designer.ReportType.SubReport, m_Control.Name, Me.Properties("Report_GUID"), GUID)
                    Try
                        Me.m_Control.ReportName = Portal.Cache.GetItemTextMedium(Portal.GetItemIDbyGUID(GUID))
                    Catch
                    End Try
                End If

                Me.Properties.Item("Report_GUID").ManagedValue = GUID
                Try
                    ' If GetDataFields throws a ReportException, the list and the selected field
                    ' stay unset. The control's DataField is emptied instead.
                    Dim items As ListItems = Me.GetDataFields
                    Me.Properties.Item("SubQueryPropName").ListItems = items
                    Me.Properties.Item("SubQueryPropName").ManagedValue = Me.m_Control.DataField

                Catch ex As ReportException
                    Me.m_Control.DataField = "" 'Wert aus Styles löschen
                End Try
                ' These values are copied exactly as stored, with no defaults applied. A control
                ' with no stored entry gets whatever GetAdditionalPropertyValue returns for a
                ' missing key.
                Me.Properties.Item("SubQueryRestriction").ManagedValue = Me.m_Designer.m_SpecialSettings.GetAdditionalPropertyValue(m_Control.Name, "SubQueryRestriction")

                Me.Properties.Item("FilterXML").ManagedValue = Me.m_Designer.m_SpecialSettings.GetAdditionalPropertyValue(m_Control.Name, "FilterXML")
                Me.Properties.Item("HideEmptyReport").ManagedValue = Me.m_Designer.m_SpecialSettings.GetAdditionalPropertyValue(m_Control.Name, "HideEmptyReport")
                Me.Properties.Item("CaptionKey").ManagedValue = Me.m_Designer.m_SpecialSettings.GetAdditionalPropertyValue(m_Control.Name, "CaptionKey")
                Me.Properties.Item("OptionKey").ManagedValue = Me.m_Designer.m_SpecialSettings.GetAdditionalPropertyValue(m_Control.Name, "OptionKey")

            Finally
                m_IgnorePropertyChange = False
            End Try
        End Sub


        Protected Overrides Sub OnPropertyChanged(sender As BusinessProperty, OldValue As Object)
            If Not m_IgnorePropertyChange Then

                If m_Control IsNot Nothing Then
                    Select Case sender.Name
                        Case "CanGrow"
                            Me.m_Control.CanGrow = CType(sender.Value, Boolean)
                        Case "CanShrink"
                            Me.m_Control.CanShrink = CType(sender.Value, Boolean)

                        ' The GUID is saved before ReportName is updated, so a failed lookup is
                        ' ignored and still leaves the new GUID stored. An empty GUID makes
                        ' ReportName fall back to the control's own name.
                        Case "Report_GUID"
                            Me.m_Designer.m_SpecialSettings.SetAdditionalPropertyValue(Designer.ReportType.SubReport, Me.m_Control.Name, sender, sender.Value)
                            Try
                                Dim GUID As String = CType(sender.Value, String)
                                If GUID = "" Then
                                    Me.m_Control.ReportName = Me.m_Control.Name
                                Else
                                    Me.m_Control.ReportName = Portal.Cache.GetItemTextMedium(Portal.GetItemIDbyGUID(GUID))
                                End If
                            Catch
                            End Try

                        Case "SubQueryPropName"
                            Dim FieldName As String = ""

                            ' The control's DataField is the chosen field name prefixed by the
                            ' AdditionalPrefix of its data field structure. For example, prefix
                            ' "P" with field "Orders" gives "POrders". An empty selection clears
                            ' DataField.
                            Dim Info As String = CStr(Me.Properties.Item("SubQueryPropName").Value)
                            If Info <> "" Then
                                FieldName = DataBinder.GetDataFieldStructure(Info).AdditionalPrefix & Info
                            End If
                            Me.m_Control.DataField = FieldName

                        ' These settings-only properties are written to the special settings and
                        ' never touch the control.
                        Case "SubQueryRestriction"
                            Me.m_Designer.m_SpecialSettings.SetAdditionalPropertyValue(Designer.ReportType.SubReport, Me.m_Control.Name, sender, sender.Value)

                        Case "FilterXML"
                            Me.m_Designer.m_SpecialSettings.SetAdditionalPropertyValue(Designer.ReportType.SubReport, Me.m_Control.Name, sender, sender.Value)
                        Case "HideEmptyReport"
                            Me.m_Designer.m_SpecialSettings.SetAdditionalPropertyValue(Designer.ReportType.SubReport, Me.m_Control.Name, sender, sender.Value)

                        Case "CaptionKey"
                            Me.m_Designer.m_SpecialSettings.SetAdditionalPropertyValue(Designer.ReportType.SubReport, Me.m_Control.Name, sender, sender.Value)
                        Case "OptionKey"
                            Me.m_Designer.m_SpecialSettings.SetAdditionalPropertyValue(Designer.ReportType.SubReport, Me.m_Control.Name, sender, sender.Value)

                    End Select
                    ' The base handler is called after every applied change, including names that
                    ' no Case matches.
                    MyBase.OnPropertyChanged(sender, OldValue)
                End If

            End If
        End Sub


        ''' <summary>
        ''' The handler has three paths. With no XML yet, it builds a new collection. With an empty
        ''' "&lt;FilterCollection /&gt;" element, it expands that element around the tag. Otherwise
        ''' it splices the tag in right after the opening FilterCollection tag. Every path ends by
        ''' storing the new string in FilterXML.
        ''' </summary>
        Private Sub AddFilterTag(FilterTag As String)
            Dim Xml As String = CStr(Me.Properties("FilterXML").Value)

            If Xml = "" Then
                Me.InitFilterXML(FilterTag)
                Exit Sub
            End If

            'Add additionally TAG
            Dim StartTagCollection As String = "<FilterCollection"
            Dim EndTagCollection As String = "</FilterCollection>"
            Dim EmptyTagCollection As String = "<FilterCollection />"
            Dim StartNewTag As String = "<Filter>"

            Dim NewIsertion As Integer
            Dim InsertPos As Integer


            ' InStr is 1-based and Substring is 0-based, which is why 1 is subtracted. For Xml
            ' "<FilterCollection />" (20 characters), NewIsertion is 1, left is "" and right is
            ' Substring(20), which is "". The result is "<FilterCollection>" followed by the tag,
            ' a tab, the closing tag and a carriage return. The match is case-insensitive but
            ' requires the exact spacing and no attributes.
            NewIsertion = InStr(Xml, EmptyTagCollection, CompareMethod.Text)
            If NewIsertion > 0 Then
                Dim left As String = Xml.Substring(0, NewIsertion - 1)
                Dim right As String = Xml.Substring(NewIsertion + EmptyTagCollection.Length - 1)
                Xml = left & StartTagCollection & ">" & FilterTag & ChrW(9) & EndTagCollection & ChrW(13) & right
            Else
                'Also check if the new parameter tag is already contained before new insertion
                InsertPos = InStr(Xml, StartTagCollection, CompareMethod.Text)
                If InsertPos > 0 Then
                    ' The search restarts at the opening tag and finds its closing ">". Because
                    ' InsertPos is the 1-based position of that ">", Substring(0, InsertPos) keeps
                    ' the ">" itself.
                    InsertPos = InStr(InsertPos, Xml, ">", CompareMethod.Text)
                End If
                ' When a Filter already exists, the new tag is placed in front of the first
                ' existing one. Two tabs then indent that existing Filter line.
                NewIsertion = InStr(Xml, StartNewTag, CompareMethod.Text)
                If NewIsertion > 0 Then
                    FilterTag = FilterTag & ChrW(9) & ChrW(9)
                Else
                    'Find Index for insertion
                    FilterTag = FilterTag & ChrW(9)
                    ' With no Filter yet, the splice point is the closing collection tag instead.
                    NewIsertion = InStr(Xml, EndTagCollection, CompareMethod.Text)

                End If

                ' The text between the opening tag's ">" and the splice point is replaced, not
                ' kept. For XML built by InitFilterXML, that text is the header's carriage return
                ' plus the existing tag's leading carriage return and tab. The new tag begins with
                ' its own carriage return and tab, so the layout stays close to the original.
                If InsertPos > 0 AndAlso NewIsertion > 0 Then
                    Dim left As String = Xml.Substring(0, InsertPos)
                    Dim right As String = Xml.Substring(NewIsertion - 1)
                    Xml = left & FilterTag & right
                Else
                    ' This is reached when there is no opening FilterCollection tag, or no Filter
                    ' or closing tag after it.
                    Throw New Exception("XML structure not well formed")
                End If
            End If

            Me.Properties("FilterXML").ManagedValue = Xml
        End Sub

        ''' <summary>
        ''' This builds a filter with empty caption, option and SQL fields, MultiSelect 0 and
        ''' RestrictAlways 1. Lines break on carriage returns and are indented with tabs to match
        ''' the splicing in AddFilterTag.
        ''' </summary>
        Private Function GetNormalFilterTag() As String
            Dim FilterTag As String = ""

            FilterTag = ChrW(13) & ChrW(9) & "<Filter>" & ChrW(13)
            FilterTag = FilterTag & ChrW(9) & ChrW(9) & "<CaptionKey></CaptionKey>" & ChrW(13)
            FilterTag = FilterTag & ChrW(9) & ChrW(9) & "<OptionKey></OptionKey>" & ChrW(13)
            FilterTag = FilterTag & ChrW(9) & ChrW(9) & "<MultiSelect>0</MultiSelect>" & ChrW(13)
            FilterTag = FilterTag & ChrW(9) & ChrW(9) & "<CombineAsOR>0</CombineAsOR>" & ChrW(13)
            FilterTag = FilterTag & ChrW(9) & ChrW(9) & "<RestrictAlways>1</RestrictAlways>" & ChrW(13)
            FilterTag = FilterTag & ChrW(9) & ChrW(9) & "<SQL></SQL>" & ChrW(13)
            FilterTag = FilterTag & ChrW(9) & "</Filter>" & ChrW(13)

            Return FilterTag
        End Function

        ''' <summary>
        ''' This expand variant adds empty ExpandSQL, KeyColumn and CaptionColumn fields and sets
        ''' MultiSelect to 1. The other fields match the normal template.
        ''' </summary>
        Private Function GetExpandFilterTag() As String
            Dim FilterTag As String = ""

            FilterTag = ChrW(13) & ChrW(9) & "<Filter>" & ChrW(13)
            FilterTag = FilterTag & ChrW(9) & ChrW(9) & "<ExpandSQL></ExpandSQL>" & ChrW(13)
            FilterTag = FilterTag & ChrW(9) & ChrW(9) & "<KeyColumn></KeyColumn>" & ChrW(13)
            FilterTag = FilterTag & ChrW(9) & ChrW(9) & "<CaptionColumn></CaptionColumn>" & ChrW(13)
            FilterTag = FilterTag & ChrW(9) & ChrW(9) & "<MultiSelect>1</MultiSelect>" & ChrW(13)
            FilterTag = FilterTag & ChrW(9) & ChrW(9) & "<CombineAsOR>0</CombineAsOR>" & ChrW(13)
            FilterTag = FilterTag & ChrW(9) & ChrW(9) & "<RestrictAlways>1</RestrictAlways>" & ChrW(13)
            FilterTag = FilterTag & ChrW(9) & ChrW(9) & "<SQL></SQL>" & ChrW(13)
            FilterTag = FilterTag & ChrW(9) & "</Filter>" & ChrW(13)

            Return FilterTag
        End Function

        ''' <summary>
        ''' The collection built here carries CaptionKey and Version attributes. Because of those
        ''' attributes, later AddFilterTag calls never match the empty-tag form and always take the
        ''' splicing path.
        ''' </summary>
        Private Sub InitFilterXML(FilterTag As String)
            Dim XML As String = ""
            XML = XML & "<FilterCollection CaptionKey=""SubReportFilter"" Version=""1.0"">" & ChrW(13)
            XML = XML & FilterTag
            XML = XML & "</FilterCollection>"

            Me.Properties("FilterXML").ManagedValue = XML
        End Sub


    End Class

    ''' <summary>
    ''' Black-and-white mode, auto refresh and the image type are mirrored between the chart control
    ''' and its properties.
    ''' </summary>
    Friend Class EditChartControl
        Inherits EditBase

        Private WithEvents m_Control As GrapeCity.ActiveReports.SectionReportModel.ChartControl = Nothing

        Protected Overrides Sub OnCreate()
            MyBase.OnCreate()

            Me.Properties.Add("BlackAndWhiteMode", BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean, True, PropertyInfo.ContentType.ctNormal, 0)
            Me.Properties.Add("AutoRefresh", BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean, True, PropertyInfo.ContentType.ctNormal, 0)
            ' Each list item's value is the enum's integer, and its text is the enum name. Emf,
            ' the first item, starts out selected.
            Dim types As New ListItems(True)
            types.Add(CInt(GrapeCity.ActiveReports.SectionReportModel.ImageTypes.Emf), GrapeCity.ActiveReports.SectionReportModel.ImageTypes.Emf.ToString())
            types.Add(CInt(GrapeCity.ActiveReports.SectionReportModel.ImageTypes.Bitmap), GrapeCity.ActiveReports.SectionReportModel.ImageTypes.Bitmap.ToString())
            types(0).Selected = True
            Me.Properties.Add("ImageType", BusinessProperty.BusinessPropertyDataTypeEnum.tInteger, True, PropertyInfo.ContentType.ctNormal, 0)
            Me.Properties("ImageType").ListItems = types

        End Sub

        Protected Overrides Sub OnControlEvent(sender As Control, e As ControlEventArg)
            If e.Name = "Click" Then
                Select Case sender.Name
                    Case "ButtonOpenWizard"

                    Case "ButtonCustomize"

                    Case "ButtonSaveXML"

                    Case "ButtonLoadXML"

                    Case "ButtonClearChart"

                End Select
            End If
        End Sub


        Friend Overrides Sub SetControl(Control As Object)
            m_Type = Type.Control
            MyBase.SetControl(Control)
            Try
                m_IgnorePropertyChange = True
                Me.m_Control = CType(Control, GrapeCity.ActiveReports.SectionReportModel.ChartControl)
                Me.Properties.Item("BlackAndWhiteMode").ManagedValue = m_Control.BlackAndWhiteMode
                Me.Properties.Item("AutoRefresh").ManagedValue = m_Control.AutoRefresh
                ' The image type is stored as an Integer so that it matches the list item values.
                ' OnPropertyChanged casts it back to ImageTypes.
                Me.Properties.Item("ImageType").ManagedValue = CInt(m_Control.ImageType)

            Finally
                m_IgnorePropertyChange = False
            End Try

        End Sub

        Protected Overrides Sub OnPropertyChanged(sender As BusinessProperty, OldValue As Object)
            ' This uses the same guard as the other editors. Nothing is written while SetControl
            ' is loading or before a chart has been bound.
            If Not m_IgnorePropertyChange Then

                If m_Control IsNot Nothing Then
                    Select Case sender.Name
                        Case "BlackAndWhiteMode"
                            Me.m_Control.BlackAndWhiteMode = CType(sender.Value, Boolean)
                        Case "AutoRefresh"
                            Me.m_Control.AutoRefresh = CType(sender.Value, Boolean)
                        Case "ImageType"
                            Me.m_Control.ImageType = CType(sender.Value, GrapeCity.ActiveReports.SectionReportModel.ImageTypes)

                    End Select
                    MyBase.OnPropertyChanged(sender, OldValue)
                End If

            End If

        End Sub

    End Class

End Namespace
