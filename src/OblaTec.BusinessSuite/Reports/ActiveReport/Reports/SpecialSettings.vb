' Keeps extra property values for report sections and controls in a hashtable, and moves them to
' and from an AdditionalProperties element in the report's layout XML. LoadAdditionalProperties
' reads the layout stored for the engine's report file and fills the table. The
' SetAdditionalPropertyValue overloads and UpdateAdditionalProperty change the table in memory.
' SaveAdditionalProperties writes the table back into the layout and saves it. Load and save both
' look up each entry in the live SectionReport and skip entries whose section or control is not
' found, so the report must already hold its sections and controls before loading.
Imports OblaTec.BusinessSuite.Reports.ActiveReport.Designer.Designer
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Tools
Imports GrapeCity.ActiveReports
Imports GrapeCity.ActiveReports.SectionReportModel
Namespace Reports.ActiveReport.Reports
Friend Class SpecialSettings
    ''' <summary>
    ''' Maps keys of the form Name &amp; "_" &amp; PropertyName, e.g. "txtTotal_Visible", to
    ''' AdditionalProperty entries; assigning through the indexer replaces any entry with the same
    ''' key.
    ''' </summary>
    Private m_AdditionalProperties As New Hashtable

    Private m_RE As ReportEngine
    Private m_Report As SectionReport

    ''' <summary>
    ''' One stored value: Name points to a section or control, Type decides which of the two, and
    ''' PropertyDatatype selects how PropertyValue is read from and written to XML.
    ''' </summary>
    Class AdditionalProperty
        Friend Name As String
        Friend Type As ReportType
        Friend PropertyName As String
        Friend PropertyDatatype As BusinessProperty.BusinessPropertyDataTypeEnum
        Friend PropertyValue As Object
    End Class

    ''' <summary>
    ''' Selects the field that UpdateAdditionalProperty changes; numbering starts at 1, so a zero
    ''' value matches no member and no Case there.
    ''' </summary>
    Friend Enum AdditionalPropertyItem
        Name = 1
        Type
        PropertyName
        PropertyDatatype
        PropertyValue
    End Enum

    Sub New(ByVal ReportEngine As ReportEngine, ByVal Report As SectionReport)
        m_RE = ReportEngine
        m_Report = Report

    End Sub

    Public ReadOnly Property AdditionalProperties() As Hashtable
        Get
            Return m_AdditionalProperties
        End Get
    End Property

    ''' <summary>
    ''' Merges into the existing table rather than clearing it, so entries already present stay
    ''' unless a loaded entry has the same key.
    ''' </summary>
    Public Sub LoadAdditionalProperties()
        ' An empty layout string means nothing is stored for the report file, and the table is
        ' left unchanged.
        Dim Value As String = DefinitionBase.GetLayout(m_RE.ReportFile, False)

        If Value <> "" Then

            Dim XMLDoc As New XMLFile(Value)

            Dim additionalPropertiesElement As Xml.XmlElement = XMLDoc.GetElement("AdditionalProperties", "")

            If additionalPropertiesElement IsNot Nothing Then
                For i As Integer = 0 To additionalPropertiesElement.ChildNodes.Count - 1
                    Dim node As Xml.XmlNode = additionalPropertiesElement.ChildNodes(i)

                    ' Only element children become entries, so comment or whitespace nodes inside
                    ' AdditionalProperties are ignored.
                    If TypeOf node Is Xml.XmlElement Then
                        Dim el As Xml.XmlElement = CType(node, Xml.XmlElement)

                        Dim ap As New AdditionalProperty
                        ap.Name = XMLDoc.GetString(XMLDoc.GetElement("Name", el))
                        ap.Type = CType(XMLDoc.GetInteger(XMLDoc.GetElement("Type", el)), ReportType)

                        Dim oControl As Object
                        oControl = Nothing
                        'find the control
                        Try
                            ' Types from ReportHeader through Detail name a section, which is
                            ' looked up by name in Sections; any other type names a control. An
                            ' exception from either lookup is swallowed and leaves oControl
                            ' Nothing.
                            Select Case ap.Type
                                Case ReportType.ReportHeader To ReportType.Detail
                                    oControl = m_Report.Sections(ap.Name)
                                Case Else
                                    oControl = ReportBase.FindControl(m_Report, ap.Name)
                            End Select
                        Catch
                        End Try

                        ' Entries whose section or control no longer exists in the report are
                        ' dropped here, so they are never loaded and are not written back on the
                        ' next save.
                        If oControl IsNot Nothing Then
                            ap.PropertyName = XMLDoc.GetString(XMLDoc.GetElement("PropertyName", el))
                            ap.PropertyDatatype = CType(XMLDoc.GetInteger(XMLDoc.GetElement("PropertyDatatype", el)), BusinessProperty.BusinessPropertyDataTypeEnum)

                            Select Case ap.PropertyDatatype
                                Case BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean
                                    ap.PropertyValue = XMLDoc.GetBoolean(XMLDoc.GetElement("PropertyValue", el))
                                Case BusinessProperty.BusinessPropertyDataTypeEnum.tInteger, BusinessProperty.BusinessPropertyDataTypeEnum.tInteger _
                                            , BusinessProperty.BusinessPropertyDataTypeEnum.tInteger
                                    ap.PropertyValue = XMLDoc.GetInteger(XMLDoc.GetElement("PropertyValue", el))
                                Case BusinessProperty.BusinessPropertyDataTypeEnum.tDecimal
                                    ' An empty PropertyValue yields Decimal.Zero. A non-empty one
                                    ' is parsed with the invariant culture, so "1.5" reads as one
                                    ' and a half on any locale, which matches the format
                                    ' SaveAdditionalProperties writes.
                                    ap.PropertyValue = Decimal.Zero

                                    Dim dVal As String = XMLDoc.GetString(XMLDoc.GetElement("PropertyValue", el))
                                    If dVal <> "" Then
                                        ap.PropertyValue = Decimal.Parse(dVal, System.Globalization.CultureInfo.InvariantCulture)
                                    End If
                                Case BusinessProperty.BusinessPropertyDataTypeEnum.tDate
                                    ap.PropertyValue = XMLDoc.GetDate(XMLDoc.GetElement("PropertyValue", el))
                                Case BusinessProperty.BusinessPropertyDataTypeEnum.tID _
                                            , BusinessProperty.BusinessPropertyDataTypeEnum.tID
                                    ap.PropertyValue = XMLDoc.GetLong(XMLDoc.GetElement("PropertyValue", el))
                                Case Else
                                    ' Text values are written HTML-encoded, so decoding here
                                    ' reverses the HtmlEncode in SaveAdditionalProperties.
                                    ap.PropertyValue = System.Web.HttpUtility.HtmlDecode(XMLDoc.GetString(XMLDoc.GetElement("PropertyValue", el)))
                            End Select

                            ' Uses the same key as the setters, so a later element with the same
                            ' name and property name replaces an earlier one.
                            m_AdditionalProperties(ap.Name & "_" & ap.PropertyName) = ap
                        End If
                    End If
                Next
            End If
        End If

    End Sub

    ''' <summary>
    ''' Rebuilds the whole AdditionalProperties element from the in-memory table and saves the
    ''' layout, so the file keeps only the table entries whose section or control still resolves;
    ''' nothing is saved when no layout is stored.
    ''' </summary>
    Public Sub SaveAdditionalProperties()
        Dim ReportLayout As String = DefinitionBase.GetLayout(m_RE.ReportFile, False)
        If ReportLayout <> "" Then
            Dim XMLDoc As New XMLFile(ReportLayout)
            Dim additionalPropertiesElement As Xml.XmlElement = XMLDoc.GetElement("AdditionalProperties", "")

            ' A new element replaces the old one as a whole instead of editing it, which drops
            ' stored entries that are no longer in the table.
            Dim newElement As Xml.XmlNode = XMLDoc.XMLDocument.CreateNode(Xml.XmlNodeType.Element, "AdditionalProperties", "")

            Dim keys As ICollection = m_AdditionalProperties.Keys
            Dim en As IEnumerator = keys.GetEnumerator()
            ' Holds the child elements as raw XML text, which becomes the new element's InnerXml
            ' after the loop.
            Dim Value As String = ""

            While (en.MoveNext())
                Dim key As Object = en.Current
                Dim ap As AdditionalProperty = CType(m_AdditionalProperties(key), AdditionalProperty)

                If ap IsNot Nothing Then
                    'find the control
                    Dim oControl As Object
                    oControl = Nothing

                    Try
                        Select Case ap.Type
                            Case ReportType.ReportHeader To ReportType.Detail
                                oControl = m_Report.Sections(ap.Name)
                            Case Else
                                oControl = ReportBase.FindControl(m_Report, ap.Name)
                        End Select
                    Catch
                    End Try

                    If oControl IsNot Nothing Then
                        Value &= "<AdditionalProperty>" & vbNewLine
                        Value &= vbTab & "<Name>" & ap.Name & "</Name>" & vbNewLine
                        Value &= vbTab & "<Type>" & ap.Type & "</Type>" & vbNewLine
                        Value &= vbTab & "<PropertyName>" & ap.PropertyName & "</PropertyName>" & vbNewLine
                        Value &= vbTab & "<PropertyDatatype>" & ap.PropertyDatatype & "</PropertyDatatype>" & vbNewLine

                        Select Case ap.PropertyDatatype
                            Case BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean _
                                        , BusinessProperty.BusinessPropertyDataTypeEnum.tInteger, BusinessProperty.BusinessPropertyDataTypeEnum.tInteger _
                                        , BusinessProperty.BusinessPropertyDataTypeEnum.tInteger
                                Value &= vbTab & "<PropertyValue>" & CInt(ap.PropertyValue) & "</PropertyValue>" & vbNewLine
                            Case BusinessProperty.BusinessPropertyDataTypeEnum.tDecimal
                                ' Invariant formatting keeps the decimal separator a dot, so
                                ' LoadAdditionalProperties can parse the value back on any locale.
                                Value &= vbTab & "<PropertyValue>" & CDec(ap.PropertyValue).ToString(System.Globalization.CultureInfo.InvariantCulture) & "</PropertyValue>" & vbNewLine
                            Case BusinessProperty.BusinessPropertyDataTypeEnum.tID _
                                        , BusinessProperty.BusinessPropertyDataTypeEnum.tID _
                                        , BusinessProperty.BusinessPropertyDataTypeEnum.tDate
                                Value &= vbTab & "<PropertyValue>" & CLng(ap.PropertyValue) & "</PropertyValue>" & vbNewLine
                            Case Else
                                ' Encoding escapes characters such as < and &, so the text cannot
                                ' break the markup that InnerXml parses below.
                                Value &= vbTab & "<PropertyValue>" & System.Web.HttpUtility.HtmlEncode(CStr(ap.PropertyValue)) & "</PropertyValue>" & vbNewLine
                        End Select
                        Value &= "</AdditionalProperty>" & vbNewLine

                    End If
                End If
            End While

            ' Setting InnerXml parses the collected text into child nodes; an empty table leaves
            ' the element empty.
            newElement.InnerXml = Value

            ' The element is appended under the document root the first time and otherwise takes
            ' the old element's place.
            If additionalPropertiesElement Is Nothing Then
                XMLDoc.XMLDocument.DocumentElement.AppendChild(newElement)
            Else
                XMLDoc.XMLDocument.DocumentElement.ReplaceChild(newElement, additionalPropertiesElement)
            End If

            'set the layout as text
            ReportLayout = XMLDoc.XMLText
            ' Only what is in the table reaches the file, so callers must load or set every entry
            ' they want to keep before saving.
            DefinitionBase.SaveLayoutToFile(m_RE.ReportFile, ReportLayout, False)
        End If

    End Sub

    Public Function GetAdditionalPropertyValue(ByVal Name As String, ByVal PropertyName As String) As Object
        If m_AdditionalProperties Is Nothing Then
            Return Nothing
        End If


        ' Builds the same key as the setters; a missing key returns Nothing, as does an entry
        ' whose stored PropertyName differs from the one requested.
        Dim oKey As String = Name & "_" & PropertyName
        Dim rValue As Object = m_AdditionalProperties(oKey)
        If rValue IsNot Nothing Then
            Dim Prop As AdditionalProperty = CType(rValue, AdditionalProperty)

            If Prop.PropertyName = PropertyName Then
                Return Prop.PropertyValue
            End If
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' Adds or replaces the entry for a section or control and takes the property's name and data
    ''' type from the BusinessProperty; the value is stored as given and converted only when saved.
    ''' </summary>
    Public Sub SetAdditionalPropertyValue(ByVal Type As ReportType, ByVal Name As String, ByVal Prop As BusinessProperty, ByVal PropertyValue As Object)
        Dim ap As New AdditionalProperty
        ap.Name = Name
        ap.Type = Type
        ap.PropertyName = Prop.Name
        ap.PropertyDatatype = Prop.DataType
        ap.PropertyValue = PropertyValue

        m_AdditionalProperties(Name & "_" & Prop.Name) = ap
    End Sub

    ''' <summary>
    ''' Does the same as the other overload, but receives the property's name and data type
    ''' directly.
    ''' </summary>
    Public Sub SetAdditionalPropertyValue(ByVal Type As ReportType, ByVal Name As String, ByVal PropName As String, ByVal PropDatatype As BusinessProperty.BusinessPropertyDataTypeEnum, ByVal PropertyValue As Object)
        Dim ap As New AdditionalProperty
        ap.Name = Name
        ap.Type = Type
        ap.PropertyName = PropName
        ap.PropertyDatatype = PropDatatype
        ap.PropertyValue = PropertyValue

        m_AdditionalProperties(Name & "_" & PropName) = ap
    End Sub

    ''' <summary>
    ''' Changes one field of every entry whose key contains ControlName, ignoring case. Each entry
    ''' is then stored again under the key built from its current Name and PropertyName.
    ''' </summary>
    Friend Sub UpdateAdditionalProperty(ByVal ControlName As String, ByVal PropertyItem As AdditionalPropertyItem, ByVal NewValue As Object)
        ' Matching keys are collected first because the second loop changes the table, and a
        ' Hashtable cannot be changed while its keys are being enumerated.
        Dim aKeys As New ArrayList

		For Each key As String In m_AdditionalProperties.Keys

			If InStr(key, ControlName, CompareMethod.Text) > 0 Then
				aKeys.Add(key)
			End If
		Next

		For j As Integer = 0 To aKeys.Count - 1
			Dim key As String = CStr(aKeys(j))
			Dim rValue As AdditionalProperty = CType(m_AdditionalProperties(key), AdditionalProperty)

			If rValue IsNot Nothing Then
				Select Case PropertyItem
					Case AdditionalPropertyItem.Name
						rValue.Name = CStr(NewValue)
						' A rename removes the old key here so the entry is not left under both
						' names; the insert below adds it under the new name, e.g. "txtA_Visible"
						' becomes "txtB_Visible".
						m_AdditionalProperties.Remove(key)

					Case AdditionalPropertyItem.PropertyDatatype
						rValue.PropertyDatatype = CType(CInt(NewValue), BusinessProperty.BusinessPropertyDataTypeEnum)

					Case AdditionalPropertyItem.PropertyName
						rValue.PropertyName = CStr(NewValue)

					Case AdditionalPropertyItem.PropertyValue
						rValue.PropertyValue = NewValue

					Case AdditionalPropertyItem.Type
						rValue.Type = CType(CInt(NewValue), ReportType)

				End Select

				' For Type, PropertyDatatype and PropertyValue changes, the rebuilt key equals the
				' old one, so this overwrites the entry in place.
				m_AdditionalProperties(rValue.Name & "_" & rValue.PropertyName) = rValue
			End If
		Next
	End Sub

End Class
End Namespace
