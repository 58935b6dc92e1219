' Formats sales document reports whose detail rows show document items of several kinds, switching
' sections and controls on or off while each section is formatted. GetAnchorPrefix maps the
' current item's BOID to a control-name prefix, and OnFormat uses it in the Detail section to show
' only that row type's controls and to shift them up to the topmost anchor. The "GROUPHEADER2"
' entry in FormatFlags carries state between sections: the page header reads it and the page
' footer removes it. OnBeforeRunSubReport decides per detail row whether the bill-of-materials
' subreport is printed.
Imports Nortavex.Diagnostics.Extensions
Imports Nortavex.BusinessApplication
Imports Nortavex.Business

Namespace Reports.ActiveReport.Reports.Sales
	Public Class DocumentAndDocumentItemBaseReport
		Inherits DocumentBaseReport

		''' <summary>
		''' Receives the warning written when a detail control is shifted above the top of its
		''' section.
		''' </summary>
		Shared ReadOnly ts As New Global.System.Diagnostics.TraceSource("Portal.Printing")

		Public Sub New(R As ReportEngine)
			MyBase.New(R)
		End Sub

#Region "Actions & Events"

		Protected Overrides Sub OnBeforeRunSubReport(SectionName As String, ControlName As String, ReportGUID As String)
			MyBase.OnBeforeRunSubReport(SectionName, ControlName, ReportGUID)

			' Applies only when the named subreport exists and uses the expected report GUID. An
			' item whose BOID differs from the reference item ID never shows it. Outside preview,
			' the master document's expand flag decides.
			If SectionName = "Detail" Then
				Dim RSI As Reportbase.SubReportInfos = Me.m_SubReports("BomStructureSubreport")
				If Not RSI Is Nothing AndAlso RSI.ReportGUID = "0da74eb6-1740-46ca-a80d-9e19b0dbac17" Then
					'toon de stuklijst alleen bij artikelen
					Dim ItemId As Long = Me.GetFieldValue("Detail.SalesDocumentItem_ProductVariant_ID")
					Dim ItemBOID As Long = ReportEngine.Portal.Cache.GetItemBOID(ItemId)
					If ItemBOID <> ReportEngine.Portal.GetItemIDbyGUID("6547eb1b-205a-4049-bed4-16413fe25f28") Then
						RSI.ShowSubreport = False
					ElseIf Not ReportEngine.InPreviewMode Then
#Region " Initialize BOM Lines "

						RSI.ShowSubreport = CBool(Me.GetFieldValue("Master.SalesDocument_ExpandBomInReports"))
#End Region

					Else
						RSI.ShowSubreport = Nothing 'show subreport in Preview mode
					End If
				End If
			End If

		End Sub

		Protected Overrides Sub OnFormat(Section As ReportBase.ARSections.ARSection)
			MyBase.OnFormat(Section)
			Select Case Section.Name
				Case "PageFooter"
					' Removing the flag here means each page header sees only a value set after
					' the previous page footer.
					FormatFlags.Remove("GROUPHEADER2")
				Case "ReportFooter"
					' Stays -1 when there is no "Tax_Optional" control or its value is non-empty.
					' It becomes 0 only for an empty value, which is the one case that hides
					' "AmountTotalsExcl".
					Dim TaxOptionalEmpty As Integer = -1
					Dim AmountTotalsExcl As ReportBase.ARControls.ARControl = Nothing
					For ic As Integer = 0 To Section.Controls.Count - 1
						Dim ctrl As ReportBase.ARControls.ARControl = Section.Controls(ic)
						If ctrl.Name = "Tax_Optional" Then
							If CStr(ctrl.Value) = "" Then
								TaxOptionalEmpty = 0
							End If
						ElseIf ctrl.Name = "AmountTotalsExcl" Then
							AmountTotalsExcl = ctrl
						End If
					Next
					If Not AmountTotalsExcl Is Nothing AndAlso TaxOptionalEmpty = 0 Then
						AmountTotalsExcl.Visible = False
					End If
				Case "PageHeader"
					TemplateSalesDocuments.ApplyWaterMark(Me.ReportEngine, Section, TableMaster)
					Dim OptiLine As Boolean = False
					' If the flag is absent, OptiLine keeps False, so the balance label and amount
					' box are hidden.
					FormatFlags.TryGetValue("GROUPHEADER2",OptiLine)
					For ic As Integer = 0 To Section.Controls.Count - 1
						Dim ctrl As ReportBase.ARControls.ARControl = Section.Controls(ic)
						If ctrl.Name = "Label_R_Balance" Then
							ctrl.Visible = OptiLine
						ElseIf ctrl.Name = "TextBox_Amount" Then
							ctrl.Visible = OptiLine
						End If
					Next
				Case "GroupHeader3"
					Dim LabelDiscount As ReportBase.ARControls.ARControl = Section.Controls("LabelDiscount")
					If Not LabelDiscount Is Nothing Then
						' The label is left as designed unless the binder is the document-item
						' binder that reports HasDiscount.
						If TypeOf Me.ReportEngine.ActiveReportDataBinder Is DataDocumentAndDocumentItemBaseReport Then
							LabelDiscount.Visible = DirectCast(Me.ReportEngine.ActiveReportDataBinder, DataDocumentAndDocumentItemBaseReport).HasDiscount
						End If
					End If

				Case "Detail"
					For i As Integer = 0 To Section.Controls.Count - 1
						If Section.Controls(i).Name = "PROD_Quantity" Then
							Dim objItemQuantity As ReportBase.ARControls.ARControl = Section.Controls("PROD_Quantity")
							' Only a format containing the "(.#)" marker is rebuilt by
							' GetOutputFormat. Other quantity formats stay untouched.
							If objItemQuantity.OutputFormat.IndexOf("(.#)") > -1 Then
								objItemQuantity.OutputFormat = Me.GetOutputFormat(objItemQuantity.DataField, objItemQuantity.OutputFormat)
								objItemQuantity.Value = objItemQuantity.Value 'keep this line to ensure new format is applied
							End If
							Exit For
						End If
					Next

					' The shift is the distance from this row type's anchor up to the topmost
					' "_ANCHOR" control. Example: topmost anchor at Top 0.1 and "SUM_ANCHOR" at
					' 0.5 give -0.4, so every visible SUM_ control moves up by 0.4. No shift is
					' made if this row's anchor is missing or is itself the topmost.
					Dim LinePrefix As String = GetAnchorPrefix(Section)
					Dim TopMostAnchor As ReportBase.ARControls.ARControl = Nothing
					For ia As Integer = 0 To Section.Controls.Count - 1
						Dim InSectionAnchor As ReportBase.ARControls.ARControl = Section.Controls(ia)
						If InSectionAnchor.Name.EndsWith("_ANCHOR") Then
							If TopMostAnchor Is Nothing OrElse TopMostAnchor.Top > InSectionAnchor.Top Then
								TopMostAnchor = InSectionAnchor
							End If
						End If
					Next
					Dim ARC_THIS As ReportBase.ARControls.ARControl = Section.Controls(LinePrefix & "ANCHOR")
					Dim VerticalAdjust As Single = 0
					Dim HasAdjustedLineUp As Boolean = TopMostAnchor IsNot Nothing AndAlso ARC_THIS IsNot Nothing AndAlso TopMostAnchor.Name <> ARC_THIS.Name
					If HasAdjustedLineUp Then
						VerticalAdjust = TopMostAnchor.Top - ARC_THIS.Top
					End If

					Dim OriginalField As ReportBase.ARControls.ARControl = Nothing
					Dim RestoreTop As Boolean = False
					' Once both "PROD_Name2" and "PROD_Description" have been seen, in either
					' order, the description is placed at Name2's Top.
					For ic As Integer = 0 To Section.Controls.Count - 1
						Dim ctrl As ReportBase.ARControls.ARControl = Section.Controls(ic)
						If ctrl.Name = "PROD_Name2" Then
							OriginalField = Section.Controls("PROD_Name2")
						ElseIf ctrl.Name = "PROD_Description" Then
							RestoreTop = True
						End If
						If Not OriginalField Is Nothing Then
							If RestoreTop Then
								Section.Controls("PROD_Description").Top = OriginalField.Top
							End If
						End If
					Next

					'voor level met summary totals and total below moet het sumbedrag niet getoond worden
					If DirectCast(Me.ReportEngine.ActiveReportDataBinder, DataDocumentAndDocumentItemBaseReport).SummaryTotalLocation = OblaTec.BusinessSuite.Reports.ActiveReport.Reports.Sales.SummaryTotalLocation.SummaryWithTotalBelow Then
						Section.Controls("SUM_Amount").Value = Nothing
					End If

					If CBool(Me.GetFieldValue("Detail.SalesDocumentItem_IsOption")) Then
						Dim prodbedrag As ReportBase.ARControls.ARControl = Section.Controls("PROD_Amount")
						If Not prodbedrag Is Nothing Then
							prodbedrag.Value = Nothing 'dan wordt dit niet meegeteld in het subtotaal
						End If
					End If
					' A sum line marked not to be included in the sum prints no amount.
					If Not CBool(Me.GetFieldValue("Detail.SalesDocumentItem_IncludeInSum")) AndAlso CType(Me.GetFieldValue("Detail.SalesDocumentItem_BOID"), Long) = Me.ReportEngine.Portal.GetItemIDbyGUID("cca7a878-b47d-4e41-a2e5-b859a1147deb") Then
						Dim SUM_Amount As ReportBase.ARControls.ARControl = Section.Controls("SUM_Amount")
						If Not SUM_Amount Is Nothing Then SUM_Amount.Value = Nothing
					End If

					For ic As Integer = 0 To Section.Controls.Count - 1
						Dim ctrl As ReportBase.ARControls.ARControl = Section.Controls(ic)

						' A control stays visible if it belongs to this row type, starts with "_",
						' or has no underscore at all. With prefix "TEXT_", "TEXT_Body" and "Logo"
						' stay visible but "PROD_Name2" is hidden. Only visible controls are
						' shifted.
						ctrl.Visible = ctrl.Name.StartsWith(LinePrefix) OrElse ctrl.Name.StartsWith("_") OrElse ctrl.Name.IndexOf("_") < 0
						If ctrl.Visible Then
							If HasAdjustedLineUp Then
								ctrl.Top = ctrl.Top + VerticalAdjust
								If ctrl.Top < 0 Then
									ts.Warning1("Element [" & ctrl.Name & "] in report [" & ReportEngine.ReportGUID & "] is moved outside of printable area")
								End If
							End If
						End If

						' A text starting with "_" hides its control even when the name check kept
						' it visible.
						If ctrl.Text <> "" AndAlso ctrl.Text.StartsWith("_") Then
							ctrl.Visible = False
						End If
						' A page break control is enabled only while it is visible, so hidden row
						' types never break the page.
						If ctrl.Name.EndsWith("pagebreak", StringComparison.InvariantCultureIgnoreCase) Then
							ctrl.InnerControl.Enabled = ctrl.Visible
						End If
					Next

			End Select

		End Sub

		''' <summary>
		''' Product-group items use the discount prefixes only if the section has controls with that
		''' prefix, and otherwise "PROD_". Sum lines use "SUMTOTAL_" when the WBS code is empty and
		''' "SUM_" otherwise. Text and page items have their own prefixes. Other items, and any
		''' exception, give "_", which leaves only underscore-prefixed and underscore-free controls
		''' visible.
		''' </summary>
		Protected Overridable Function GetAnchorPrefix(Section As ReportBase.ARSections.ARSection) As String
			Try
				Dim BOID As Long = Me.GetFieldValue("Detail.SalesDocumentItem_BOID")
				Dim in_products As Boolean = ReportEngine.Portal.IsBOIDInGroup(BOID, "3fe286ee-c75f-48dc-9c73-1775b0205911")
				If in_products Then
					If BOID = Constants.Sales.Objects.DocumentDiscountLine.Id AndAlso ContainsAnchor(Section, "DOCDISCOUNT_") Then
						Return "DOCDISCOUNT_"
					ElseIf BOID = Constants.Sales.Objects.SubtotalDiscountLine.Id AndAlso ContainsAnchor(Section, "GRDISCOUNT_") Then
						Return "GRDISCOUNT_"
					Else
						Return "PROD_"
					End If
				Else
					If BOID = ReportEngine.Portal.GetItemIDbyGUID("cca7a878-b47d-4e41-a2e5-b859a1147deb") Then
						If CStr(GetFieldValue("Detail.BW2WBSCode")) = "" Then
							Return "SUMTOTAL_"
						Else
							Return "SUM_"
						End If
					ElseIf BOID = ReportEngine.Portal.GetItemIDbyGUID("0c039906-b346-47de-9337-dc722dc7a5fe") Then
						Return "TEXT_"
					ElseIf BOID = ReportEngine.Portal.GetItemIDbyGUID("2dba2c25-5469-44b1-8f3c-be8ebd1ea004") Then
						Return "PAGE_"
					End If
				End If

				Return "_"
			Catch 'noQA
				Return "_"
			End Try
		End Function

		''' <summary>
		''' Matches any control whose name starts with the prefix, anchor or not, and returns False
		''' for an empty section.
		''' </summary>
		Public Function ContainsAnchor(Section As ReportBase.ARSections.ARSection, prefix As String) As Boolean
			For idx As Integer = 0 To Section.Controls.Count - 1
				If Section.Controls(idx).Name.StartsWith(prefix) Then
					Return True
				End If
			Next
			Return False
		End Function

#End Region

	End Class

End Namespace
