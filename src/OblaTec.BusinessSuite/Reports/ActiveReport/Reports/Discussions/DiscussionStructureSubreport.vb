' Holds the discussion subreports. The data binder restricts discussions to the parent record,
' then orders the rows as a tree through Discussion_Parent_Discussion_ID. Each subject is prefixed
' with one "›" per level below the top, so depth shows in plain text. The layout colours detail
' text by the status rule's font colour and hides the remarks footer when it is empty. The
' structure variant additionally underlines the group heading of the discussion that is the parent
' report's master discussion. Layout and binder depend on the level and order columns computed
' after the fetch.
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Tools
Imports OblaTec.BW2Global.BusinessObjects
Imports GrapeCity.ActiveReports.SectionReportModel

Namespace Reports.ActiveReport.Reports.Discussions

    Public Class DiscussionStructureSubreport
        Inherits DiscussionSubreport

        Public Sub New(ByVal R As ReportEngine)
            MyBase.New(R)
        End Sub

        ''' <summary>
        ''' For GroupHeader1, the parent report's Master.Discussion_ID is compared with
        ''' Discussion_ID in the detail row just before TableDetailRowIndex. On a match, "VARIA"
        ''' controls get underlined. The same control instances format every group header, so the
        ''' else branch must remove the underline again. Each branch rebuilds the font only when the
        ''' style actually differs.
        ''' </summary>
        Protected Overrides Sub OnFormat(ByVal Section As ARSections.ARSection)
            MyBase.OnFormat(Section)

            Select Case Section.Name
                Case "GroupHeader1"
                    For I As Integer = 0 To Section.Controls.Count - 1
                        Dim oControl As ARControls.ARControl = Section.Controls(I)
                        If oControl.Name.StartsWith("VARIA") Then
                            If CLng(CType(Me.InnerActiveReport, GrapeCity.ActiveReports.SectionReport).ParentReport.Fields("Master.Discussion_ID").Value) = CLng(Me.TableDetail.GetValue(Me.TableDetailRowIndex - 1, "Discussion_ID")) Then
                                If (oControl.Font.Style And FontStyle.Underline) <> FontStyle.Underline Then
                                    oControl.Font = New System.Drawing.Font(oControl.Font, oControl.Font.Style Or FontStyle.Underline)
                                End If
                            Else
                                If (oControl.Font.Style And FontStyle.Underline) = FontStyle.Underline Then
                                    oControl.Font = New System.Drawing.Font(oControl.Font, oControl.Font.Style And Not FontStyle.Underline)
                                End If
                            End If
                        End If
                    Next
            End Select

        End Sub

    End Class

    Public Class DataDiscussionStructureSubreport
        Inherits DataDiscussionSubreport

        Public Sub New()
            MyBase.New()
        End Sub

    End Class

    ''' <summary>Sub report for the discussion to display the details of each discussion.</summary>
    Public Class DiscussionSubreport
        Inherits _DiscussionBaseReport

        Public Sub New(ByVal R As ReportEngine)
            MyBase.New(R)
        End Sub

        ''' <summary>
        ''' In Detail, the status GUID in the DETAIL_StatusID control is resolved to an item id and
        ''' looked up in the grid rule cache. Its font colour, or black when no rule exists, is
        ''' applied to every label, text box and rich text box in the section. GroupFooter3 is
        ''' hidden when DETAIL_Remarks has no text. If that control is absent, the footer's
        ''' visibility is left unchanged.
        ''' </summary>
        Protected Overrides Sub OnFormat(ByVal Section As ARSections.ARSection)
            Select Case Section.Name
                Case "Detail"
                    Dim oStatusID As ARControls.ARControl = Section.Controls("DETAIL_StatusID")
                    If oStatusID IsNot Nothing AndAlso oStatusID.Value IsNot Nothing Then
                        Dim StatusID As Long = ReportEngine.Portal.GetItemIDbyGUID(CStr(oStatusID.Value))
                        Dim Rule As OblaTec.BW2Browser.ItemRuleCache.Rule = Me.ReportEngine.Portal.GridItemRules.GetItemRule(StatusID)
                        Dim oColor As System.Drawing.Color
                        If Rule IsNot Nothing Then oColor = Rule.FontColor Else oColor = Drawing.Color.Black
                        For I As Integer = 0 To Section.Controls.Count - 1
                            Dim oControl As ARControls.ARControl = Section.Controls(I)
                            If TypeOf oControl.InnerControl Is Label OrElse
                                TypeOf oControl.InnerControl Is TextBox OrElse
                                TypeOf oControl.InnerControl Is RichTextBox Then
                                oControl.ForeColor = oColor
                            End If
                        Next
                    End If
                Case "GroupFooter3"
                    Dim oRemarks As ARControls.ARControl = Section.Controls("DETAIL_Remarks")
                    If oRemarks IsNot Nothing Then
                        If oRemarks.Text = "" Then
                            Section.Visible = False
                        Else
                            Section.Visible = True
                        End If
                    End If
            End Select
        End Sub

    End Class

    ''' <summary>Sub report for the discussion to display the details of each discussion.</summary>
    Public Class DataDiscussionSubreport
        Inherits DataDiscussionBaseReport

        ''' <summary>
        ''' Retrieve the additional or modify SQL request
        ''' </summary>
        Protected Overrides Sub OnGettingSQL()
            ' Works like the activity subreport filter, matching the field name exactly or by
            ' underscore suffix with the first branch winning. Every branch also appends the
            ' [{SQLTemplate.Discussions.WhereStandard}] token, so the standard discussion
            ' conditions apply whichever parent type is used.
            With Me
                'Context passed to the report (ex: report variant)
                If .ReportEngine.IsSubReport AndAlso SQLDetail <> "" Then
                    Dim FieldName As String = GetDataFieldStructure(ReportEngine.SubReportProperties.SubQueryDataField).FieldName
                    If FieldName <> "" Then
                        If FieldName = "Account_ID" OrElse FieldName.EndsWith("_Account_ID") Then
                            SQLDetail += " AND Discussion_Account_ID = [{ReportSubQuery}] AND [{SQLTemplate.Discussions.WhereStandard}]"
                        ElseIf FieldName = "AccountContact_ID" OrElse FieldName.EndsWith("_AccountContact_ID") Then
                            SQLDetail += " AND Discussion_AccountContact_ID = [{ReportSubQuery}] AND [{SQLTemplate.Discussions.WhereStandard}]"
                        ElseIf FieldName = "Personnel_ID" OrElse FieldName.EndsWith("_Personnel_ID") Then
                            SQLDetail += " AND Discussion_Personnel_ID = [{ReportSubQuery}] AND [{SQLTemplate.Discussions.WhereStandard}]"
                        ElseIf FieldName = "PersonnelContact_ID" OrElse FieldName.EndsWith("_PersonnelContact_ID") Then
                            SQLDetail += " AND Discussion_PersonnelContact_ID = [{ReportSubQuery}] AND [{SQLTemplate.Discussions.WhereStandard}]"
                        ElseIf FieldName = "Activity_ID" OrElse FieldName.EndsWith("_Activity_ID") Then
                            ' Matches discussions attached to the activity or held in its meeting.
                            ' It also matches discussions attached to, or held in a meeting of,
                            ' any activity sharing the parent activity's
                            ' Activity_Master_Activity_ID.
                            SQLDetail += " AND (Discussion_Item_ID = [{ReportSubQuery}] OR Discussion_Meeting_Activity_ID = [{ReportSubQuery}] OR Discussion_Meeting_Activity_ID IN ( SELECT Activity_ID FROM terpActivities WHERE Activity_Master_Activity_ID = (SELECT Activity_Master_Activity_ID FROM terpActivities WHERE Activity_ID=[{ReportSubQuery}])) OR Discussion_Item_ID IN ( SELECT Activity_ID FROM terpActivities WHERE Activity_Master_Activity_ID = (SELECT Activity_Master_Activity_ID FROM terpActivities WHERE Activity_ID=[{ReportSubQuery}])) ) AND [{SQLTemplate.Discussions.WhereStandard}]"
                        ElseIf FieldName = "Product_ID" OrElse FieldName.EndsWith("_Product_ID") Then
                            SQLDetail += " AND Discussion_Product_ID = [{ReportSubQuery}] AND [{SQLTemplate.Discussions.WhereStandard}]"
                        ElseIf FieldName = "Discussion_ID" OrElse FieldName.EndsWith("_Discussion_ID") Then
                            ' This branch alone also uses the [{Discussion_Item_ID}] token, adding
                            ' the discussion whose id equals that value.
                            SQLDetail += " AND (Discussion_Item_ID = [{ReportSubQuery}] OR Discussion_ID IN (SELECT Discussion_ID FROM terpDiscussions WHERE Discussion_ID = [{Discussion_Item_ID}] )) AND [{SQLTemplate.Discussions.WhereStandard}]"
                        ElseIf FieldName = "Document_ID" OrElse FieldName.EndsWith("_Document_ID") Then
                            SQLDetail += " AND Discussion_Item_ID = [{ReportSubQuery}] AND [{SQLTemplate.Discussions.WhereStandard}]"
                        ElseIf FieldName = "Case_ID" OrElse FieldName.EndsWith("_Case_ID") Then
                            SQLDetail += " AND Discussion_Item_ID = [{ReportSubQuery}] AND [{SQLTemplate.Discussions.WhereStandard}]"
                        ElseIf FieldName = "Project_ID" OrElse FieldName.EndsWith("_Project_ID") Then
                            SQLDetail += " AND Discussion_Project_ID = [{ReportSubQuery}] AND [{SQLTemplate.Discussions.WhereStandard}]"
                        End If
                    End If
                End If
            End With
        End Sub

        Protected Overrides Sub OnAfterAddDataFields()
            MyBase.OnAfterAddDataFields()
            ' Registers BW2Order as a detail field with no default.
            AddDataField(SQLType.Detail, "BW2Order", "", Nothing)
        End Sub

        ''' <summary>
        ''' Base level/order processing runs first, because BW2Level is read next, and it runs only
        ''' when rows exist. A level-3 subject "Budget" becomes "›› Budget", level 2 becomes "›
        ''' Budget", and level 1 is left with no prefix and no space.
        ''' </summary>
        Protected Overrides Sub OnAfterGetData()
            If TableDetail.RowCount > 0 Then
                MyBase.OnAfterGetData()
                For I As Integer = 0 To TableDetail.RowCount - 1
                    Dim Space As String = StrDup(CInt(TableDetail.GetValue(I, "BW2Level")) - 1, "›")
                    If CInt(TableDetail.GetValue(I, "BW2Level")) > 1 Then
                        Space &= " "
                    End If
                    TableDetail.SetValue(I, "Discussion_Subject", Space & CStr(TableDetail.GetValue(I, "Discussion_Subject")))
                Next
            End If
        End Sub

    End Class

    Public Class _DiscussionBaseReport
        Inherits ReportBase

        Public Sub New(ByVal R As ReportEngine)
            MyBase.New(R)
        End Sub
    End Class

    Public Class DataDiscussionBaseReport
        Inherits DataBinder

        Protected Overrides Sub OnAfterGetData()
            If TableDetail.RowCount > 0 Then
                ' Computes the tree ordering of the detail rows from each discussion's id and
                ' parent id. Skipping an empty table avoids calling it with no rows.
                TableUtilities.UpdateLevelOrder(TableDetail, "Discussion_ID", "Discussion_Parent_Discussion_ID")
            End If
        End Sub

    End Class

End Namespace
