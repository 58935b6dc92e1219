' Merges ActiveReports layout templates into a report's own XML layout. FillTemplateInfos must run
' first: it follows the chain of linked template IDs, then loads each template's layout and copy
' flags into RE.Templates. ReplaceTemplateInformation walks those templates in list order and
' rewrites each template's Master. data fields with that template's prefix. It then copies the
' template's print width, page settings, style sheet and sections into the report layout, feeding
' each result into the next template and saving at the end. The InsertXMLTag overloads find where
' a new section goes among the existing ones, and the last function reads one property of a print
' job configuration linked to a report.
Imports OblaTec.BW2Browser
Imports OblaTec.BW2Browser.Tools
Imports System.Xml
Imports System.Runtime
Imports Control = GrapeCity.ActiveReports.SectionReportModel.Control
Imports Nortavex.BW2Client

Namespace Reports.ActiveReport
	Public Class Definition
		Inherits DefinitionBase

		''' <summary>
		''' Rebuilds each attribute by name and value inside DOM's document, because XmlAttribute
		''' nodes owned by another XmlDocument cannot be appended directly.
		''' </summary>
		Private Shared Sub AppendXMLTagAttributes(ByVal DOM As XMLFile, ByVal Tag As XmlNode, ByVal Attributes As XmlAttributeCollection)
			For i As Integer = 0 To Attributes.Count - 1
				Dim SourceAttribute As XmlAttribute = Attributes.Item(i)
				Dim NewAttribute As XmlAttribute = DOM.XMLDocument.CreateAttribute(SourceAttribute.Name)
				NewAttribute.Value = SourceAttribute.Value
				Tag.Attributes.Append(NewAttribute)
			Next
		End Sub

		''' <summary>
		''' Creates the element in the target document with no namespace. Assigning InnerXml
		''' re-parses the source markup there, which is how template content crosses documents
		''' without ImportNode.
		''' </summary>
		Private Shared Function AddXMLTag(ByVal DOM As XMLFile, ByVal Name As String, ByVal Attributes As XmlAttributeCollection, ByVal InnerXML As String) As XmlNode
			Dim NewNode As XmlNode = DOM.XMLDocument.CreateNode(XmlNodeType.Element, Name, "")
			AppendXMLTagAttributes(DOM, NewNode, Attributes)
			NewNode.InnerXml = InnerXML
			Return NewNode
		End Function

		''' <summary>
		''' Level encodes the section kind: 1 is page header/footer, 2 to 16 are groups 1 to 15, and
		''' 17 is detail. Tags maps lowercased section names to existing nodes, so a header is
		''' placed after a neighbour and a footer before one.
		''' </summary>
		Private Shared Sub InsertXMLTag(ByVal Tag As XmlElement, ByVal InsertTag As XmlElement, ByVal Tags As Hashtable, Level As Integer, ByVal InsertAsHeader As Boolean)
			If (InsertAsHeader) Then
				' This branch does not check ContainsKey. A missing neighbour yields Nothing, and
				' XmlNode.InsertAfter with a null reference inserts at the start. For example,
				' groupheader3 gives Level 4 and is placed after groupfooter2, or first if there
				' is none.
				If ((Level >= 3) AndAlso (Level <= 16)) Then
					Tag.InsertAfter(InsertTag, CType(Tags("groupfooter" & (Level - 2).ToString()), XmlNode))
				ElseIf ((Level = 17) AndAlso Tags.ContainsKey("groupheader16")) Then
					Tag.InsertAfter(InsertTag, CType(Tags("groupheader16"), XmlNode))
				ElseIf ((Level = 2) AndAlso Tags.ContainsKey("pagefooter")) Then
					Tag.InsertAfter(InsertTag, CType(Tags("pagefooter"), XmlNode))
				ElseIf ((Level = 1) AndAlso Tags.ContainsKey("reportheader")) Then
					Tag.InsertAfter(InsertTag, CType(Tags("reportheader"), XmlNode))
				Else
					' With no matching neighbour, a header goes to the front.
					Tag.InsertBefore(InsertTag, Tag.FirstChild)
				End If
			Else
				' A missing key yields Nothing here as well, and InsertBefore with a null
				' reference appends at the end.
				If (Level >= 3) AndAlso (Level <= 16) Then
					Tag.InsertBefore(InsertTag, CType(Tags("groupfooter" & (Level - 2).ToString()), XmlNode))
				ElseIf (Level = 2) AndAlso Tags.ContainsKey("pagefooter") Then
					Tag.InsertBefore(InsertTag, CType(Tags("pagefooter"), XmlNode))
				ElseIf (Level = 1) AndAlso Tags.ContainsKey("reportfooter") Then
					Tag.InsertBefore(InsertTag, CType(Tags("reportfooter"), XmlNode))
				Else
					' With no matching neighbour, a footer goes to the end.
					Tag.InsertAfter(InsertTag, Tag.LastChild)
				End If
			End If
		End Sub

		''' <summary>
		''' Dispatches on the section type name. An empty key inserts nothing, so a template section
		''' without a Type attribute is silently dropped.
		''' </summary>
		Private Shared Sub InsertXMLTag(ByVal Tag As XmlElement, ByVal InsertTag As XmlElement, ByVal Key As String)
			If (Key = "") Then
				Return
			End If
			' Lowercased because the Tags keys built below are lowercased too.
			Key = Key.ToLower(System.Globalization.CultureInfo.InvariantCulture)
			' Report header and footer need no lookup: they are always the first and last child.
			If (Key = "reportheader") OrElse (Key = "reportfooter") Then
				Select Case Key

                    Case "reportheader"
                        Tag.InsertBefore(InsertTag, Tag.FirstChild)
                    Case "reportfooter"
                        Tag.AppendChild(InsertTag)

                End Select
			Else
				Dim Tags As New Hashtable
				For i As Integer = 0 To Tag.ChildNodes.Count - 1
					Dim Node As XmlNode = Tag.ChildNodes(i)
					If (TypeOf Node Is XmlElement) Then
						' Keys each section by the value of its first attribute, so this relies on
						' that attribute being first and on every element child having at least
						' one attribute.
						Dim Name As String = Node.Attributes(0).InnerXml.ToLower(System.Globalization.CultureInfo.InvariantCulture)
						Tags(Name) = Node
					End If
				Next
				Select Case Key
					Case "pageheader"
						InsertXMLTag(Tag, InsertTag, Tags, 1, True)
					Case "pagefooter"
						InsertXMLTag(Tag, InsertTag, Tags, 1, False)
					Case "detail"
						' Level 17 places detail after groupheader16 if present, otherwise at the
						' front.
						InsertXMLTag(Tag, InsertTag, Tags, 17, True)
					Case Else
						If (Key.StartsWith("groupheader", StringComparison.InvariantCultureIgnoreCase)) Then
							' Reads the number after the 11 characters of "groupheader" and adds
							' one. For example, "groupheader1" becomes Level 2, which is placed
							' after the page footer. A non-numeric suffix makes CInt throw.
							Dim Level As Integer = CInt(Key.Substring(11)) + 1
							InsertXMLTag(Tag, InsertTag, Tags, Level, True)
						ElseIf Key.StartsWith("groupfooter", StringComparison.InvariantCultureIgnoreCase) Then
							Dim Level As Integer = CInt(Key.Substring(11)) + 1
							InsertXMLTag(Tag, InsertTag, Tags, Level, False)
						End If
				End Select
			End If
		End Sub

		''' <summary>
		''' Does nothing when the report file has no layout. Otherwise it applies every template in
		''' RE.Templates to the layout and writes the result back.
		''' </summary>
		Public Shared Sub ReplaceTemplateInformation(ByVal RE As ReportEngine)
			Dim cLayout As String = GetLayout(RE.ReportFile, False)
			If (Not cLayout = "") Then
				Dim cBW2PageSettings As String = "PageSettings"
				Dim cBW2StyleSheet As String = "StyleSheet"
				Dim cBW2Sections As String = "Sections"
				Dim BW2Prefix As String = "Report_"
				Dim BW2Placeholder As String = "BW2IgnoreReplacements"

				' Templates are applied one after another onto the same cLayout, so a later
				' template overwrites what an earlier one copied.
				For iTemplate As Integer = 0 To RE.Templates.Count - 1
					Dim Template As ReportEngine.ReportTemplateInfo = CType(RE.Templates(iTemplate), ReportEngine.ReportTemplateInfo)
					Dim TmpTemplateLayout As String = Template.Layout
					If (Not TmpTemplateLayout = "") Then
						' Three-step swap: fields that already read Master.Report_ are parked
						' under a placeholder, every other Master. field gets the template's
						' prefix, then the parked ones are restored. With prefix "T1.",
						' DataField="Master.Name" becomes DataField="T1.Master.Name", while
						' DataField="Master.Report_Title" stays as it is. Matching is
						' case-insensitive.
						TmpTemplateLayout = Replace(TmpTemplateLayout, "DataField=" & Chr(34) & "Master." & BW2Prefix, BW2Placeholder,
													1, -1, Microsoft.VisualBasic.CompareMethod.Text)
						TmpTemplateLayout = Replace(TmpTemplateLayout, "DataField=" & Chr(34) & "Master.", "DataField=" & Chr(34) &
													Template.Prefix & "Master.", 1, -1, Microsoft.VisualBasic.CompareMethod.Text)
						TmpTemplateLayout = Replace(TmpTemplateLayout, BW2Placeholder, "DataField=" & Chr(34) & "Master." & BW2Prefix, 1,
													-1, Microsoft.VisualBasic.CompareMethod.Text)
						If (cLayout = "") Then
							Dim tmpTemplatePath As String = RE.GetBaseTemplatePath(ReportEngine.ReportType.ActiveReport, "BaseTemplate")
							If System.IO.File.Exists(tmpTemplatePath) Then
								cLayout = GetLayout(tmpTemplatePath, False)
							End If

							If (cLayout = "") Then
								cLayout = "<?xml version=" & Chr(34) & "1.0" & Chr(34) & " encoding=" & Chr(34) & "UTF-8" & Chr(34) & "?>" & Chr(
											   13) & Chr(
											   10) & "<ActiveReportsLayout Version=" & Chr(34) & "3" & Chr(34) & " PrintWidth=" & Chr(
											   34) & "10725" & Chr(34) & " DocumentName=" & Chr(34) & "ActiveReports Document" & Chr(34) &
										   " ScriptLang=" & Chr(34) & "C#" & Chr(34) & ">" & Chr(13) & Chr(10) &
										   vbTab & "<StyleSheet>" & Chr(13) & Chr(10) &
										   vbTab & vbTab & "<Style Name=" & Chr(
											   34) & "Normal" & Chr(34) & " Value=" & Chr(
											   34) & "font-family: Arial; font-style: normal; font-variant: inherit; " &
										   "font-weight: normal; font-size: 10pt; font-size-adjust: inherit; font-stretch: inherit; color: " &
										   "rgb(0,0,0); background-repeat: inherit; background-attachment: inherit; opacity: inherit; word-sp" &
										   "acing: inherit; letter-spacing: inherit; text-decoration: none; vertical-align: inherit; text-tra" &
										   "nsform: inherit; text-align: inherit; text-indent: inherit; unicode-bidi: inherit; line-height: i" &
										   "nherit; white-space: inherit; ddo-char-set: 0; " & Chr(34) & " />" & Chr(13) & Chr(10) &
										   vbTab & vbTab & "<Style Name=" & Chr(
											   34) & "Heading1" & Chr(34) & " Value=" & Chr(
											   34) & "font-family: inherit; font-style: inherit; font-variant: inherit; " &
										   "font-weight: bold; font-size: 16pt; font-size-adjust: inherit; font-stretch: inherit; " & Chr(34) &
										   " />" & Chr(13) & Chr(10) &
										   vbTab & vbTab & "<Style Name=" & Chr(
											   34) & "Heading2" & Chr(34) & " Value=" & Chr(
											   34) & "font-family: Times New Roman; font-style: italic; font-variant: inherit; " &
										   "font-weight: bold; font-size: 14pt; font-size-adjust: inherit; font-stretch: inherit; " & Chr(34) &
										   " />" & Chr(13) & Chr(10) &
										   vbTab & vbTab & "<Style Name=" & Chr(
											   34) & "Heading3" & Chr(34) & " Value=" & Chr(
											   34) & "font-family: inherit; font-style: inherit; font-variant: inherit; " &
										   "font-weight: bold; font-size: 13pt; font-size-adjust: inherit; font-stretch: inherit; " & Chr(34) &
										   " />" & Chr(13) & Chr(10) &
										   vbTab & "</StyleSheet>" & Chr(13) & Chr(10) &
										   vbTab & "<Sections>" & Chr(13) & Chr(10) &
										   vbTab & vbTab & "<Section Type=" & Chr(34) & "Detail" & Chr(34) & " Name=" & Chr(
											   34) & "Detail" & Chr(34) & " Height=" & Chr(34) & "0" & Chr(34) & " BackColor=" & Chr(
											   34) & "16777215" & Chr(34) & " CanShrink=" & Chr(34) & "0" & Chr(34) & " />" & Chr(13) & Chr(10) &
										   vbTab & "</Sections>" & Chr(13) & Chr(10) &
										   vbTab & "<PageSettings " &
										   "LeftMargin=" & Chr(34) & "567" & Chr(34) & " RightMargin=" & Chr(34) & "567" & Chr(34) & " TopMargin=" & Chr(
											   34) & "567" & Chr(34) &
										   " BottomMargin=" & Chr(34) & "567" & Chr(34) & " PaperSize=" & Chr(
											   34) & "9" & Chr(34) & " PaperWidth=" & Chr(34) & "11906" & Chr(34) & " PaperHeight=" & Chr(
											   34) & "16838" & Chr(34) & " PaperName=" & Chr(34) & "" & Chr(34) & " />" & Chr(13) & Chr(10) &
										   "</ActiveReportsLayout>" & Chr(13) & Chr(10)
							End If
						End If

						' TmpXMLFile holds the prefixed template, ReportXMLFile the report layout
						' being built. All copies go from the first into the second.
						Dim TmpXMLFile As New XMLFile(TmpTemplateLayout)
						Dim ReportXMLFile As New XMLFile(cLayout)

						If Template.CopyPageSettings Then
							' Copies the root PrintWidth attribute, creating it on the report root
							' when it is absent.
							Dim PrintWidth As XmlAttribute = TmpXMLFile.XMLDocument.DocumentElement.Attributes("PrintWidth")
							If Not (PrintWidth Is Nothing) Then
								Dim Attr As XmlAttribute = ReportXMLFile.XMLDocument.DocumentElement.Attributes("PrintWidth")
								If Attr Is Nothing Then
									Attr = ReportXMLFile.XMLDocument.CreateAttribute(PrintWidth.Name)
									Attr.Value = PrintWidth.Value
									ReportXMLFile.XMLDocument.DocumentElement.Attributes.Append(Attr)
								Else
									Attr.Value = PrintWidth.Value
								End If
							End If

							Dim TmpElement As XmlElement = TmpXMLFile.GetElement(cBW2PageSettings, "")
							If Not TmpElement Is Nothing Then
								Dim TmpTemplateElement As XmlElement = ReportXMLFile.GetElement(cBW2PageSettings, "")
								' The PageSettings element is rebuilt inside the report document
								' and then either replaces the existing one or is appended at the
								' end.
								Dim NewElement As XmlNode = AddXMLTag(ReportXMLFile, cBW2PageSettings, TmpElement.Attributes,
																	  TmpElement.InnerXml)
								If TmpTemplateElement Is Nothing Then
									ReportXMLFile.XMLDocument.DocumentElement.AppendChild(NewElement)
								Else
									ReportXMLFile.XMLDocument.DocumentElement.ReplaceChild(NewElement, TmpTemplateElement)
								End If
							End If
						End If

						If Template.CopyStyles Then  'Sonst werden keine Styles ben”tigt
							Dim CLSA As Boolean = Not Template.CustomStylesAllowed
							Dim TmpElement As XmlElement = TmpXMLFile.GetElement(cBW2StyleSheet, "")
							If Not TmpElement Is Nothing Then
								Dim TmpTemplateElement As XmlElement = ReportXMLFile.GetElement(cBW2StyleSheet, "")
								Dim NewElement As XmlNode = AddXMLTag(ReportXMLFile, cBW2StyleSheet, TmpElement.Attributes,
																	  TmpElement.InnerXml)
								If TmpTemplateElement Is Nothing Then
									' Prepended so that a newly added StyleSheet comes before
									' Sections, as in the default layout above.
									ReportXMLFile.XMLDocument.DocumentElement.PrependChild(NewElement)
								Else
									ReportXMLFile.XMLDocument.DocumentElement.ReplaceChild(NewElement, TmpTemplateElement)
								End If
							End If

							' When the template forbids custom styles, each control's Style
							' attribute in the report sections is filtered. Declarations naming a
							' font, colour, decoration or alignment property are removed, and all
							' others are kept.
							If (CLSA = True) Then
								'Kein Custom Style erlaubt => Font der Sections entfernen...
								Dim TmpTemplateElement As XmlElement = ReportXMLFile.GetElement(cBW2Sections, "")
								If Not TmpTemplateElement Is Nothing Then
									For iSection As Integer = 0 To TmpTemplateElement.ChildNodes.Count - 1
										Dim TmpSection As XmlNode = TmpTemplateElement.ChildNodes(iSection)
										For iControl As Integer = 0 To TmpSection.ChildNodes.Count - 1
											If TypeOf (TmpSection.ChildNodes(iControl)) Is XmlElement Then
												Dim att As XmlAttribute = CType(TmpSection.ChildNodes(iControl), XmlElement).GetAttributeNode("Style")
												If Not att Is Nothing Then
													If Not Trim(att.InnerText) = "" Then
														Dim NewStyle As String = ""
														Dim Styles() As String = Split(att.InnerText, ";")
														For i As Integer = 0 To Styles.GetUpperBound(0)
															Dim TmpStyle As String = Trim(Styles(i))
															If Not TmpStyle = "" Then
																' InStr substring matching also catches compound
																' names: "color" already removes background-color.
																' For example, "font-size: 9pt; left: 0" becomes
																' "left: 0;".
																If InStr(TmpStyle, "font-family", Microsoft.VisualBasic.CompareMethod.Text) <= 0 AndAlso
																   InStr(TmpStyle, "font-style", Microsoft.VisualBasic.CompareMethod.Text) <= 0 AndAlso
																   InStr(TmpStyle, "font-weight", Microsoft.VisualBasic.CompareMethod.Text) <= 0 AndAlso
																   InStr(TmpStyle, "font-size", Microsoft.VisualBasic.CompareMethod.Text) <= 0 AndAlso
																   InStr(TmpStyle, "color", Microsoft.VisualBasic.CompareMethod.Text) <= 0 AndAlso
																   InStr(TmpStyle, "background-color", Microsoft.VisualBasic.CompareMethod.Text) <= 0 AndAlso
																   InStr(TmpStyle, "text-decoration", Microsoft.VisualBasic.CompareMethod.Text) <= 0 AndAlso
																   InStr(TmpStyle, "vertical-align", Microsoft.VisualBasic.CompareMethod.Text) <= 0 AndAlso
																   InStr(TmpStyle, "text-align", Microsoft.VisualBasic.CompareMethod.Text) <= 0 Then
																	NewStyle &= TmpStyle & ";"
																End If
															End If
														Next
														' Every kept declaration is re-terminated with ";".
														' If all are removed, the attribute becomes an empty
														' string rather than being deleted.
														att.InnerText = NewStyle
													End If
												End If
											End If
										Next
									Next
								End If
							End If
						End If

						Dim TmpElement2 As XmlElement = TmpXMLFile.GetElement(cBW2Sections, "")
						If Not TmpElement2 Is Nothing Then
							Dim TmpTemplateElement As XmlElement = ReportXMLFile.GetElement(cBW2Sections, "")
							' A report without a Sections element takes the template's whole block
							' unchanged.
							If TmpTemplateElement Is Nothing Then
								Dim NewElement As XmlNode = AddXMLTag(ReportXMLFile, cBW2Sections, TmpElement2.Attributes,
																	  TmpElement2.InnerXml)
								ReportXMLFile.XMLDocument.DocumentElement.AppendChild(NewElement)
							Else
								For iSection As Integer = 0 To TmpElement2.ChildNodes.Count - 1
									If TypeOf (TmpElement2.ChildNodes(iSection)) Is XmlElement Then
										Dim TmpSectionElement As XmlElement = CType(TmpElement2.ChildNodes(iSection), XmlElement)
										If Not (TypeOf (TmpSectionElement) Is XmlElement) Then
											Continue For
										End If
										' Only template sections with a non-zero Height are
										' copied. A missing Height gives GetAttribute an empty
										' string, and Decimal.Parse then throws.
										If Not Decimal.Parse(TmpSectionElement.GetAttribute("Height"), System.Globalization.CultureInfo.InvariantCulture) = 0 Then
											Dim SectionType As String = TmpSectionElement.GetAttribute("Type")
											' Sections are matched by their Type attribute. A
											' match is replaced in place, and a new type is placed
											' by InsertXMLTag so the header/footer nesting stays
											' ordered.
											Dim TmpTemplateSectionElement As XmlNode = TmpTemplateElement.SelectSingleNode("Section[@Type=" & Chr(34) &
																												   SectionType & Chr(
																												   34) & "]")
											Dim NewElement As XmlNode = AddXMLTag(ReportXMLFile, "Section", TmpSectionElement.Attributes,
																				  TmpSectionElement.InnerXml)
											If TmpTemplateSectionElement Is Nothing Then
												InsertXMLTag(TmpTemplateElement, CType(NewElement, XmlElement), SectionType)
											Else
												TmpTemplateElement.ReplaceChild(NewElement, TmpTemplateSectionElement)
											End If
										End If
									End If
								Next
							End If
						End If

						' The serialized result becomes the input for the next template.
						cLayout = ReportXMLFile.XMLText
					End If
				Next

				SaveLayoutToFile(RE.ReportFile, cLayout, False)
			End If
		End Sub

		''' <summary>
		''' Rebuilds RE.Templates from scratch. It first collects the ID chain, then reads all
		''' template rows in one query and copies layout, SQL and copy flags into each entry.
		''' </summary>
		Public Shared Sub FillTemplateInfos(ByVal RE As ReportEngine, ByVal Optional AsPDF As Boolean = False)
			RE.Templates.Clear()
			Dim IDs As String = ""

			If RE.ReportTemplateID <> 0 Then
				IDs = GetTemplateInfos(RE, RE.ReportTemplateID, IDs, AsPDF)
			End If

			If Not IDs = "" Then
				' IDs holds only numeric IDs joined by commas, as built in GetTemplateInfos.
				Dim tTemplates As Table = RE.Portal.GetTableNoCacheUpdate("SELECT * FROM terpReports WHERE Report_ID IN (" & IDs & ")")
				For iTemplate As Integer = 0 To RE.Templates.Count - 1
					Dim Template As ReportEngine.ReportTemplateInfo = CType(RE.Templates(iTemplate), ReportEngine.ReportTemplateInfo)
					Dim r As Integer = tTemplates.GetRowIndex(Template.ID, "Report_ID")
					Template.SQLDefault = CStr(tTemplates.GetValue(r, "Report_SQLMaster"))
					Template.Layout = CStr(tTemplates.GetValue(r, "Report_LayoutString"))
					Template.CopyPageSettings = CBool(tTemplates.GetValue(r, "Report_CopyPageSettings"))
					Template.CopyStyles = CBool(tTemplates.GetValue(r, "Report_CopyStyles"))
					Template.CustomStylesAllowed = CBool(tTemplates.GetValue(r, "Report_CustomStylesAllowed"))
					' Stores the updated entry back at the same index of RE.Templates.
					RE.Templates(iTemplate) = Template
				Next
			End If
		End Sub

		''' <summary>
		''' Recursive walk along the template links. Each step appends one entry and its ID, and an
		''' ID of 0 ends the chain. For example, if template 10 links to 20 and 20 links to nothing,
		''' the result is "10,20" and the prefixes end in 1. and 2.
		''' </summary>
		Private Shared Function GetTemplateInfos(ByVal RE As ReportEngine, ByVal TemplateID As Long, ByVal IDs As String,
												 ByVal Optional AsPDF As Boolean = False) As String
			If TemplateID = 0 Then Return IDs

			If Not RE.Portal.Cache.IsCached(TemplateID) Then
				' Any ID in the chain that the portal cache does not know aborts the whole fill
				' with an ArgumentException.
				Throw New ArgumentException(String.Format("Invalid report template id [{0}]", TemplateID))
			End If

			Dim NewReportTemplateInfo As New ReportEngine.ReportTemplateInfo

			NewReportTemplateInfo.ID = TemplateID
			' The prefix number is the entry's position in the list counted from one, which is
			' what ReplaceTemplateInformation writes into the Master. fields.
			NewReportTemplateInfo.Prefix = RE.m_DefaultReportTemplatePrefix & RE.Templates.Count + 1 & "."
			RE.Templates.Add(NewReportTemplateInfo)

			If Not IDs = "" Then
				IDs &= ","
			End If

			IDs &= CStr(TemplateID)

			' The PDF link is only tried on the first step: every recursive call passes False, so
			' deeper levels always follow the normal template link.
			If AsPDF AndAlso RE.GetItemID(NewReportTemplateInfo.ID, "[{Report_Template_Report_PDF_ID}]") <> 0 Then
				IDs = GetTemplateInfos(RE, RE.GetItemID(NewReportTemplateInfo.ID, "[{Report_Template_Report_PDF_ID}]"), IDs, False)
			Else
				IDs = GetTemplateInfos(RE, RE.GetItemID(NewReportTemplateInfo.ID, "[{Report_Template_Report_ID}]"), IDs, False)
			End If
			Return IDs
		End Function

		''' <summary>
		''' Returns 0 for report ID 0 without querying the database. Otherwise it reads propertyName
		''' from the first print job configuration linked to the report for the business object
		''' looked up by GUID.
		''' </summary>
		Public Shared Function GetAssociatedPrintJobConfigurationLinkProperty(ByVal reportId As Object, ByVal propertyName As String,
																			  ByVal isPersonnel As Boolean) As Long
			If CLng(reportId) = 0 Then
				Return 0
			Else
				Dim req As String = "SELECT TOP 1 " & propertyName &
									" FROM twofPrintJobConfigurations " &
									" JOIN twofPrintJobConfigurationLinks ON PrintJobConfiguration_ID = PrintJobConfigurationLink_PrintJobConfiguration_ID " &
									" WHERE PrintJobConfigurationLink_BOID = " & Portal.CurrentInstance.GetItemIDbyGUID(
										"36b99349-865f-4962-9271-f704ec2f8eef") &
									" AND PrintJobConfigurationLink_Report_ID = " & CLng(reportId)

				' Personnel mode limits the query to the current user's configuration. Otherwise
				' only configurations with no personnel assignment match.
				If isPersonnel Then
					req &= " AND PrintJobConfiguration_Personnel_ID = " & Portal.CurrentInstance.User.ID
				Else
					req &= " AND PrintJobConfiguration_Personnel_ID IS NULL "
				End If
				' The value returned by the query is converted with CLng, so a non-numeric result
				' makes the conversion throw.
				Return CLng(Portal.CurrentInstance.GetSQLValue(req))
			End If
		End Function
	End Class
End Namespace
