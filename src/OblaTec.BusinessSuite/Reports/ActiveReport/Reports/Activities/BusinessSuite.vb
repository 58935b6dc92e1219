' Supplies the activity reports and subreports, mostly as pairs of a layout class (ReportBase
' descendants, reacting per section in OnFormat) and a data binder (DataBinder descendants,
' adjusting SQL or fetched tables in override hooks). The binders narrow subreport SQL to the
' parent record, translate related item ids into display text, substitute a placeholder in design
' mode and refresh document type icons. On the layout side, one class hides a group of controls
' unless the first master row's business object type is one of two fixed types.
Imports OblaTec.BW2Global
Imports OblaTec.BW2Global.BusinessObjects
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Tools

Namespace Reports.ActiveReport.Reports.Activities

    ''' <summary>
    ''' Sub report per joint
    ''' </summary>
    Public Class DataActivitiesSubReport
        Inherits DataBinder

        ''' <summary>
        ''' Builds the subreport filter from the name of the parent data field that feeds the
        ''' subquery. The name matches a branch either exactly or by a suffix that includes the
        ''' leading underscore, so "Owner_Account_ID" takes the account branch while "XAccount_ID"
        ''' matches nothing. The first matching branch wins. The [{ReportSubQuery}] token stays in
        ''' the SQL text as written, and this method does no substitution.
        ''' </summary>
        Protected Overrides Sub OnGettingSQL()
            ' Outside a subreport, or with an empty detail query, nothing is appended, so a filter
            ' never starts a query of its own.
            If Me.ReportEngine.IsSubReport AndAlso SQLDetail <> "" Then
                Dim FieldName As String = GetDataFieldStructure(ReportEngine.SubReportProperties.SubQueryDataField).FieldName

                ' An empty field name, or one that no branch below recognises, leaves SQLDetail
                ' unchanged.
                If FieldName <> "" Then
                    If FieldName = "Account_ID" OrElse FieldName.EndsWith("_Account_ID") Then
                        ' An activity matches on its own account column or on any row in
                        ' terpItemsAdditionalRelations that links the activity to the parent id.
                        SQLDetail &= " AND (Activity_Account_ID = [{ReportSubQuery}] OR EXISTS (SELECT ItemAdditionalRelation_Item_ID FROM terpItemsAdditionalRelations WHERE ItemAdditionalRelation_Item_ID=Activity_ID AND ItemAdditionalRelation_Related_Item_ID=[{ReportSubQuery}]))"
                    ElseIf FieldName = "AccountContact_ID" OrElse FieldName.EndsWith("_AccountContact_ID") Then
                        SQLDetail &= " AND (Activity_AccountContact_ID = [{ReportSubQuery}] OR EXISTS (SELECT ItemAdditionalRelation_Item_ID FROM terpItemsAdditionalRelations WHERE ItemAdditionalRelation_Item_ID=Activity_ID AND ItemAdditionalRelation_Related_Item_ID=[{ReportSubQuery}]))"
                    ElseIf FieldName = "Personnel_ID" OrElse FieldName.EndsWith("_Personnel_ID") Then
                        ' Personnel is the only branch that tests two activity columns, the
                        ' assignee and the activity's own personnel, before falling back to the
                        ' relation table.
                        SQLDetail &= " AND (Activity_AssignedTo_Personnel_ID = [{ReportSubQuery}] OR Activity_Personnel_ID=[{ReportSubQuery}] OR EXISTS (SELECT ItemAdditionalRelation_Item_ID FROM terpItemsAdditionalRelations WHERE ItemAdditionalRelation_Item_ID=Activity_ID AND ItemAdditionalRelation_Related_Item_ID=[{ReportSubQuery}]))"
                    ElseIf FieldName = "PersonnelContact_ID" OrElse FieldName.EndsWith("_PersonnelContact_ID") Then
                        SQLDetail &= " AND (Activity_PersonnelContact_ID = [{ReportSubQuery}] OR EXISTS (SELECT ItemAdditionalRelation_Item_ID FROM terpItemsAdditionalRelations WHERE ItemAdditionalRelation_Item_ID=Activity_ID AND ItemAdditionalRelation_Related_Item_ID=[{ReportSubQuery}]))"
                    ElseIf FieldName = "Activity_ID" OrElse FieldName.EndsWith("_Activity_ID") Then
                        ' For a parent activity id of 10 whose Activity_Activity_ID is 5, this
                        ' matches rows with id 5 or parent 5 (its siblings), and also rows whose
                        ' parent is 10. It excludes id 10 itself and participant copies. If 10's
                        ' parent is 0, the "0 NOT IN" test drops the sibling part and only direct
                        ' children remain. Relations count in both directions.
                        SQLDetail &= " AND (((((Activity_ID IN (SELECT Activity_Activity_ID FROM terpActivities WHERE Activity_ID=[{ReportSubQuery}]) OR Activity_Activity_ID IN (SELECT Activity_Activity_ID FROM terpActivities WHERE Activity_ID=[{ReportSubQuery}])) AND 0 NOT IN (SELECT Activity_Activity_ID FROM terpActivities WHERE Activity_ID=[{ReportSubQuery}])) OR (Activity_Activity_ID=[{ReportSubQuery}])) AND Activity_ID<>[{ReportSubQuery}] AND Activity_CreatedAsParticipant=0) OR EXISTS (SELECT ItemAdditionalRelation_Item_ID FROM terpItemsAdditionalRelations WHERE (ItemAdditionalRelation_Item_ID=Activity_ID AND ItemAdditionalRelation_Related_Item_ID=[{ReportSubQuery}]) OR (ItemAdditionalRelation_Item_ID=[{ReportSubQuery}] AND ItemAdditionalRelation_Related_Item_ID=Activity_ID)))"
                    ElseIf FieldName = "Product_ID" OrElse FieldName.EndsWith("_Product_ID") Then
                        SQLDetail &= " AND (Activity_Product_ID = [{ReportSubQuery}] OR EXISTS (SELECT ItemAdditionalRelation_Item_ID FROM terpItemsAdditionalRelations WHERE ItemAdditionalRelation_Item_ID=Activity_ID AND ItemAdditionalRelation_Related_Item_ID=[{ReportSubQuery}]))"
                    ElseIf FieldName = "Discussion_ID" OrElse FieldName.EndsWith("_Discussion_ID") Then
                        ' Discussions and documents filter only on Activity_Item_ID; neither
                        ' consults the relation table.
                        SQLDetail &= " AND ( Activity_Item_ID=[{ReportSubQuery}] )"
                    ElseIf FieldName = "Document_ID" OrElse FieldName.EndsWith("_Document_ID") Then
                        SQLDetail &= " AND ( Activity_Item_ID=[{ReportSubQuery}] )"
                    ElseIf FieldName = "Case_ID" OrElse FieldName.EndsWith("_Case_ID") Then
                        ' Has the same shape as the activity branch, but the anchor is the
                        ' Case_Item_ID stored on the parent case row rather than an activity's
                        ' parent.
                        SQLDetail &= " AND (((((Activity_ID IN (SELECT Case_Item_ID FROM terpCases WHERE Case_ID=[{ReportSubQuery}]) OR Activity_Activity_ID IN (SELECT Case_Item_ID FROM terpCases WHERE Case_ID=[{ReportSubQuery}])) AND 0 NOT IN (SELECT Case_Item_ID FROM terpCases WHERE Case_ID=[{ReportSubQuery}])) OR (Activity_Item_ID=[{ReportSubQuery}])) AND Activity_ID<>[{ReportSubQuery}] AND Activity_CreatedAsParticipant=0) OR EXISTS (SELECT ItemAdditionalRelation_Item_ID FROM terpItemsAdditionalRelations WHERE (ItemAdditionalRelation_Item_ID=Activity_ID AND ItemAdditionalRelation_Related_Item_ID=[{ReportSubQuery}]) OR (ItemAdditionalRelation_Item_ID=[{ReportSubQuery}] AND ItemAdditionalRelation_Related_Item_ID=Activity_ID)))"
                    ElseIf FieldName = "Project_ID" OrElse FieldName.EndsWith("_Project_ID") Then
                        ' This is the only branch that also appends an ORDER BY, sorting by end
                        ' date and then subject; every other branch leaves the order to the base
                        ' query.
                        SQLDetail &= " AND Activity_Project_ID=[{ReportSubQuery}] ORDER BY Activity_DateEnd, Activity_Subject"
                    End If
                End If
            End If
        End Sub

    End Class

    Public Class ActivityRelationSubreport
        Inherits ReportBase

        Public Sub New(ByVal R As ReportEngine)
            MyBase.New(R)
        End Sub

    End Class

    ''' <summary>
    ''' Related Controls sub report
    ''' </summary>
    Public Class DataActivityRelationSubreport
        Inherits DataBinder

        ''' <summary>
        ''' Adds an empty string column, then has FullTranslate fill it for each row from the
        ''' related item id and BOID columns, using the "Medium" text form.
        ''' </summary>
        Protected Overrides Sub OnGettingData()
            TableDetail.Columns.Add("ItemAdditionalRelation_Related_Item_Text", DataTypeEnum.tString)
            TableDetail.FullTranslate(ReportEngine.Portal, "ItemAdditionalRelation_Related_Item_ID", "ItemAdditionalRelation_Related_Item_BOID", "ItemAdditionalRelation_Related_Item_Text", "Medium")
        End Sub

    End Class

    Public Class ActivityReport
        Inherits ActivityBaseReport

        Public Sub New(ByVal R As ReportEngine)
            MyBase.New(R)
        End Sub

        ''' <summary>
        ''' Base formatting runs first. The master table's row 0 decides visibility for every
        ''' section formatted. When its BOID equals neither of the two item ids resolved from fixed
        ''' GUIDs, each control whose name starts with "ABR" in the section is hidden.
        ''' </summary>
        Protected Overrides Sub OnFormat(ByVal Section As ARSections.ARSection)
            MyBase.OnFormat(Section)

            If TableMaster.Columns.Exists("Activity_BOID") AndAlso TableMaster.RowCount >= 0 Then
                If Not CBool(TableMaster.GetValue(0, "Activity_BOID") = ReportEngine.Portal.GetItemIDbyGUID("7dd6f515-f455-4549-8a74-b4e4f8576d69") OrElse TableMaster.GetValue(0, "Activity_BOID") = ReportEngine.Portal.GetItemIDbyGUID("715f3444-2492-462c-8d94-c12272d21ca4")) Then
                    For I As Integer = 0 To Section.Controls.Count - 1
                        Dim oControl As ARControls.ARControl = Section.Controls(I)
                        If oControl.Name.StartsWith("ABR") Then
                            oControl.Visible = False
                        End If
                    Next
                End If
            End If
        End Sub

    End Class

    Public Class DataActivityReport
        Inherits DataActivityBaseReport

        ''' <summary>
        ''' In design mode every occurrence of the [{Activity_Activity_ID}] token in both queries
        ''' becomes 0, matched case-insensitively from the first character. The queries therefore
        ''' still parse without a real parent activity.
        ''' </summary>
        Protected Overrides Sub OnBeforeGetData()
            If ReportEngine.InDesignMode Then
                SQLMaster = Replace(SQLMaster, "[{Activity_Activity_ID}]", "0", 1, , CompareMethod.Text)
                SQLDetail = Replace(SQLDetail, "[{Activity_Activity_ID}]", "0", 1, , CompareMethod.Text)
            End If
        End Sub

    End Class

    Public Class DataDocumentsSubreport
        Inherits DataBinder

        ''' <summary>
        ''' Fills Document_Type_Icon from Document_Type, and only when a detail table was fetched.
        ''' </summary>
        Protected Overrides Sub OnGettingData()
            If TableDetail IsNot Nothing Then
                BusinessSuiteBase.RefreshDocumentType(ReportEngine.Portal, TableDetail, "Document_Type", "Document_Type_Icon")
            End If
        End Sub

        Protected Overrides Sub OnInit()
            MyBase.OnInit()
        End Sub

    End Class

End Namespace
