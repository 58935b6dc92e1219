' Adjusts the sections of purchase document reports with item lines as each one is formatted. Page
' footers clear the GROUPHEADER2 flag, and page headers apply the watermark and show the balance
' controls only while that flag is set. Report footers hide AmountTotalsExcl when Tax_Optional is
' empty, and GroupHeader3 shows the discount label from the binder's HasDiscount. Detail sections
' pick a control-name prefix for the row's item type through GetAnchorPrefix. Only matching
' controls stay visible, and they are shifted vertically so that their anchor sits where the
' topmost anchor is.
Imports System.Collections.Generic
Imports OblaTec.BW2Browser.Tools
Imports OblaTec.BW2Global
Imports OblaTec.BW2Global.Data
Imports OblaTec.BW2Global.Extensions
Imports Nortavex.Diagnostics.Extensions

Namespace Reports.ActiveReport.Reports.Purchase
	''' <summary>
	''' Support for documents with document items
	''' </summary>
	''' <remarks></remarks>
	Public Class DocumentAndDocumentItemBaseReport
		Inherits DocumentBaseReport

        Private Shared ReadOnly ts As New System.Diagnostics.TraceSource("Portal.Printing")

        Public Sub New(R As ReportEngine)
            MyBase.New(R)
        End Sub

        Protected Overrides Sub OnFormat(Section As ReportBase.ARSections.ARSection)
            ' call base class
            MyBase.OnFormat(Section)

            Select Case Section.Name
                Case "PageFooter"
                    ' Removing the flag at each page footer means the next page header shows the
                    ' balance controls only if the flag is set again in between.
                    Me.FormatFlags.Remove("GROUPHEADER2")
                Case "ReportFooter"
                    Dim iTaxOptionalEmpty As Integer = -1
                    Dim oAmountTotalsExcl As ReportBase.ARControls.ARControl = Nothing

                    For iControl = 0 To Section.Controls.Count - 1
                        Dim oControl As ReportBase.ARControls.ARControl = Section.Controls.Item(iControl)

                        If oControl.Name = "Tax_Optional" Then
                            ' When no Tax_Optional control exists the marker stays -1, so
                            ' AmountTotalsExcl keeps its designed visibility.
                            If CStr(oControl.Value) = "" Then
                                iTaxOptionalEmpty = 0
                            End If
                        ElseIf oControl.Name = "AmountTotalsExcl" Then
                            oAmountTotalsExcl = oControl
                        End If
                    Next

                    If oAmountTotalsExcl IsNot Nothing AndAlso iTaxOptionalEmpty = 0 Then
                        oAmountTotalsExcl.Visible = False
                    End If
                Case "PageHeader"
                    'add watermark
                    TemplatePurchaseDocuments.ApplyWaterMark(Me.ReportEngine, Section, Me.TableMaster)

                    Dim bTotalsExclOnFirstPage As Boolean = False
                    ' If GROUPHEADER2 is absent, TryGetValue leaves False and both balance
                    ' controls are hidden.
                    Me.FormatFlags.TryGetValue("GROUPHEADER2", bTotalsExclOnFirstPage)

                    For iControl = 0 To Section.Controls.Count - 1
                        Dim oControl As ReportBase.ARControls.ARControl = Section.Controls.Item(iControl)

                        If oControl.Name = "Label_R_Balance" Then
                            oControl.Visible = bTotalsExclOnFirstPage
                        ElseIf oControl.Name = "TextBox_Amount" Then
                            oControl.Visible = bTotalsExclOnFirstPage
                        End If
                    Next
                Case "GroupHeader3"
                    'show report labels only when needed
                    Dim oLabelDiscount As ReportBase.ARControls.ARControl = Section.Controls.Item("LabelDiscount")
                    ' Binders of other types leave the label as designed.
                    If oLabelDiscount IsNot Nothing AndAlso TypeOf (Me.ReportEngine.ActiveReportDataBinder) Is DataDocumentAndDocumentItemBaseReport Then
                        oLabelDiscount.Visible = (CType(Me.ReportEngine.ActiveReportDataBinder, DataDocumentAndDocumentItemBaseReport)).HasDiscount
                    End If
                Case "Detail"
                    'Format PROD_Quantity
                    For iControl2 = 0 To Section.Controls.Count - 1
                        Dim oControl2 As ReportBase.ARControls.ARControl = Section.Controls.Item(iControl2)

                        If oControl2.Name = "PROD_Quantity" Then
                            Dim PROD_Quantity As ReportBase.ARControls.ARControl = Section.Controls.Item("PROD_Quantity")

                            ' The format is replaced only when it contains "(.#)", and the loop
                            ' stops at the first PROD_Quantity control.
                            If PROD_Quantity.OutputFormat.IndexOf("(.#)") > -1 Then
                                PROD_Quantity.OutputFormat = GetOutputFormat(PROD_Quantity.DataField, PROD_Quantity.OutputFormat)
                                '' retrigger value calculation
                                PROD_Quantity.Value = PROD_Quantity.Value
                            End If

                            Exit For
                        End If
                    Next

                    Dim sPrefix As String = GetAnchorPrefix()

                    Dim iTopOffSet As Single = 0.0F
                    Dim oFirstAnchor As ReportBase.ARControls.ARControl = Nothing

                    'look for anchors
                    For iControl = 0 To Section.Controls.Count - 1
                        Dim oControl As ReportBase.ARControls.ARControl = Section.Controls.Item(iControl)
                        If oControl.Name.EndsWith("_ANCHOR") Then
                            'Calculate the offset for all controls
                            If oFirstAnchor Is Nothing OrElse oFirstAnchor.Top > oControl.Top Then
                                'get the first position
                                oFirstAnchor = oControl
                            End If
                        End If
                    Next

                    Dim oExtraAnchor As ReportBase.ARControls.ARControl = Section.Controls.Item(sPrefix & "ANCHOR")
                    Dim bHasCorrectiveTopOffset As Boolean = (oFirstAnchor IsNot Nothing AndAlso oExtraAnchor IsNot Nothing AndAlso oFirstAnchor.Name <> oExtraAnchor.Name)

                    If bHasCorrectiveTopOffset Then
                        ' Example: topmost anchor at 0.1 and SUM_ANCHOR at 0.6 give an offset of
                        ' -0.5, so visible SUM_ controls move up 0.5. If the current prefix owns
                        ' the topmost anchor, the names match and nothing moves.
                        iTopOffSet = oFirstAnchor.Top - oExtraAnchor.Top
                    Else
                        'no suppression necessary
                    End If

                    Dim oDescriptionFirstLine As ReportBase.ARControls.ARControl = Nothing
                    Dim bShowPrepareSuppress As Boolean = False

                    For iControl2 = 0 To Section.Controls.Count - 1
                        Dim oControl As ReportBase.ARControls.ARControl = Section.Controls.Item(iControl2)

                        If oControl.Name = "PROD_Name2" Then
                            oDescriptionFirstLine = Section.Controls.Item("PROD_Name2")
                        ElseIf oControl.Name = "PROD_Description" Then
                            bShowPrepareSuppress = True
                        Else
                            'do nothing
                        End If

                        ' Once both PROD_Name2 and PROD_Description have been seen,
                        ' PROD_Description is aligned to PROD_Name2's top; later iterations repeat
                        ' the same assignment.
                        If oDescriptionFirstLine IsNot Nothing Then
                            If bShowPrepareSuppress Then
                                'shift down
                                Dim oProdDescription As ReportBase.ARControls.ARControl = Section.Controls.Item("PROD_Description")
                                oProdDescription.Top = oDescriptionFirstLine.Top
                            Else
                                'do nothing
                            End If
                        End If
                    Next

                    For iControl2 = 0 To Section.Controls.Count - 1
                        Dim oControl As ReportBase.ARControls.ARControl = Section.Controls.Item(iControl2)

                        ' With prefix "SUM_", "SUM_Total", "_Line" and "Line1" stay visible while
                        ' "PROD_Name2" is hidden. With prefix "_", only names starting with "_" or
                        ' containing no underscore remain.
                        oControl.Visible = oControl.Name.StartsWith(sPrefix) OrElse oControl.Name.StartsWith("_") OrElse (oControl.Name.IndexOf("_") < 0)
                        If oControl.Visible Then
                            If bHasCorrectiveTopOffset Then
                                'Move down
                                oControl.Top = oControl.Top + iTopOffSet
                                ' The control is still moved; a negative top is only logged.
                                If oControl.Top < 0 Then
                                    ts.Warning1("Element [" & oControl.Name & "] in report [" & Me.ReportEngine.ReportGUID & "] is moved outside of printable area")
                                End If
                            Else
                                'do nothing
                            End If
                        Else
                            'no need to move
                        End If

                        'hide labels
                        If oControl.Text <> "" AndAlso oControl.Text.StartsWith("_") Then
                            ' A control whose text starts with "_" is hidden even when its name
                            ' matched the prefix.
                            oControl.Visible = False
                        End If

                        'handle page breaks
                        If oControl.Name.EndsWith("pagebreak", StringComparison.InvariantCultureIgnoreCase) Then
                            'Set the Enabled property to mark the pagebreak control
                            oControl.InnerControl.Enabled = oControl.Visible
                        End If
                    Next
            End Select
        End Sub

        ''' <summary>
        ''' The row's item BOID is checked first for membership of a group, then against three
        ''' specific item ids, each mapping to a prefix. Any other item, or a failure while reading
        ''' or resolving it, falls back to "_", which leaves only generic controls visible.
        ''' </summary>
        Protected Overridable Function GetAnchorPrefix() As String
            Dim sPrefix As String
            Try
                'dynamic control naming applies based on the item type
                Dim iItemBOID As Long = GetFieldValue("Detail.PurchaseDocumentItem_BOID")

                If Me.ReportEngine.Portal.IsBOIDInGroup(iItemBOID, "0a07906d-74f6-491f-8faf-8a8c899f7297") Then
                    sPrefix = "PROD_"
                ElseIf iItemBOID = Me.ReportEngine.Portal.GetItemIDbyGUID("7cf4fe98-6f4b-4e6a-876f-ea82ef421729") Then
                    sPrefix = "SUM_"
                ElseIf iItemBOID = Me.ReportEngine.Portal.GetItemIDbyGUID("47810ff4-c0b8-4ccf-bf2b-0a28b6708e36") Then
                    sPrefix = "TEXT_"
                ElseIf iItemBOID = Me.ReportEngine.Portal.GetItemIDbyGUID("4ab90e19-824d-4d4b-b281-0976ff54e19e") Then
                    sPrefix = "PAGE_"
                Else
                    sPrefix = "_"
                End If
            Catch ex As Exception
                ts.Warning1("Item type of detail row in report [" & Me.ReportEngine.ReportGUID & "] could not be determined: " & ex.Message)
                sPrefix = "_"
            End Try

            Return sPrefix
        End Function
	End Class
End Namespace
