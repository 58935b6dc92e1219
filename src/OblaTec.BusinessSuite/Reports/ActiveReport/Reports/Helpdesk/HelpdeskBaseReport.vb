' Helpdesk report classes come in pairs: a ReportBase layout class whose OnFormat adjusts controls
' while sections print, and a DataBinder class whose hooks change the SQL or the tables around
' data loading. HelpdeskReport shows or hides the workflow and solution subreports according to
' the item group of the printed business item, and honours each subreport's Checked flag kept in
' m_SubReports. DataHelpdesksSubreport narrows the case query to the parent record by appending a
' filter chosen from the subquery field name. HelpdesksSubreport colours detail rows by the status
' item's grid rule. DataParticipantsSubreport builds its detail table from two queries of its own
' instead of the bound SQL.
Imports OblaTec.BW2Global
Imports OblaTec.BW2Browser
Imports OblaTec.BW2Browser.Tools
Imports OblaTec.BW2Browser.BusinessObjects

Imports Nortavex.Business

Namespace Reports.ActiveReport.Reports.Helpdesk

    ''' <summary>
    ''' Base class for all cases reports
    ''' </summary>
    Public Class HelpdeskBaseReport
        Inherits ReportBase

        Public Sub New(ByVal R As ReportEngine)
            MyBase.New(R)

        End Sub

    End Class

    Public Class DataHelpdeskBaseReport
        Inherits DataBinder
    End Class

    Public Class HelpdeskRelationSubreport
        Inherits ReportBase

        Public Sub New(ByVal R As ReportEngine)
            MyBase.New(R)

        End Sub

    End Class

    Public Class DataHelpdeskRelationSubreport
        Inherits DataBinder

        ''' <summary>
        ''' The column has to exist before FullTranslate runs, because FullTranslate is given it as
        ''' the target together with the related item ID and BOID columns and the "Medium" option.
        ''' </summary>
        Protected Overrides Sub OnGettingData()

            Me.TableDetail.Columns.Add("ItemAdditionalRelation_Related_Item_Text", DataTypeEnum.tString)
            Me.TableDetail.FullTranslate(Me.ReportEngine.Portal, "ItemAdditionalRelation_Related_Item_ID", "ItemAdditionalRelation_Related_Item_BOID", "ItemAdditionalRelation_Related_Item_Text", "Medium")

        End Sub

    End Class

    Public Class HelpdeskReport
        Inherits HelpdeskBaseReport

        Public Sub New(ByVal R As ReportEngine)
            MyBase.New(R)

        End Sub

        Protected Overrides Sub OnFormat(Section As ARSections.ARSection)

            MyBase.OnFormat(Section)

            ' The business item's group decides which subreports show. Workflow discussions show
            ' the workflow subreports and hide the solution ones. Solution discussions hide both.
            ' Any other item hides the workflow subreports and shows the solution ones. This runs
            ' for every formatted section, so each section's own subreport controls are handled.
            If ReportEngine.BusinessItem.BusinessObject.IsInGroup(ItemGroups.CaseWorkflowDiscussion) Then
                ValidateVisibility(Section, True, False)
            ElseIf ReportEngine.BusinessItem.BusinessObject.IsInGroup(ItemGroups.SolutionDiscussions) Then

                ValidateVisibility(Section, False, False)

            Else
                ValidateVisibility(Section, False, True)
            End If

        End Sub

        ''' <summary>
        ''' Each of the five blocks treats one named subreport control the same way and acts only
        ''' when the section returns that control. The flag sets the default visibility, and if the
        ''' m_SubReports entry still has a CaptionKey, its Checked value overrides that default.
        ''' When the flag is False, the CaptionKey is cleared and the entry is written back, so
        ''' Checked cannot turn the control on, and the cleared entry stays in m_SubReports for
        ''' later calls. Example: a solution discussion passes False, False, so SR_Workflow stays
        ''' hidden even if its entry is Checked.
        ''' </summary>
        Private Sub ValidateVisibility(Section As ARSections.ARSection, WorkflowVisible As Boolean, SolutionVisible As Boolean)
            'Special code to hide subreports if excluded
            Dim C As ARControls.ARControl

            C = Section.Controls("SR_Workflow")
            If C Is Nothing = False Then
                Dim subReport As SubReportInfos
                ' When the name has no entry, an empty SubReportInfos is created; it is stored
                ' back only in the branch that hides the control.
                subReport = CType(Me.m_SubReports(C.Name), SubReportInfos)
                If subReport Is Nothing Then subReport = New SubReportInfos

                If WorkflowVisible = False Then
                    subReport.CaptionKey = ""
                    Me.m_SubReports(C.Name) = subReport
                End If
                C.Visible = WorkflowVisible
                If subReport.CaptionKey <> "" Then C.Visible = subReport.Checked
            End If

            C = Section.Controls("SR_CRTasks")
            If C Is Nothing = False Then
                Dim subReport As SubReportInfos
                subReport = CType(Me.m_SubReports(C.Name), SubReportInfos)
                If subReport Is Nothing Then subReport = New SubReportInfos

                If WorkflowVisible = False Then
                    subReport.CaptionKey = ""
                    Me.m_SubReports(C.Name) = subReport
                End If
                C.Visible = WorkflowVisible
                If subReport.CaptionKey <> "" Then C.Visible = subReport.Checked
            End If

            C = Section.Controls("SR_CRTasksText")
            If C Is Nothing = False Then
                Dim subReport As SubReportInfos
                subReport = CType(Me.m_SubReports(C.Name), SubReportInfos)
                If subReport Is Nothing Then subReport = New SubReportInfos

                If WorkflowVisible = False Then
                    subReport.CaptionKey = ""
                    Me.m_SubReports(C.Name) = subReport
                End If
                C.Visible = WorkflowVisible
                If subReport.CaptionKey <> "" Then C.Visible = subReport.Checked
            End If

            ' The solution subreports follow SolutionVisible instead of WorkflowVisible; otherwise
            ' the rule is the same as above.
            C = Section.Controls("SR_Solution")
            If C Is Nothing = False Then
                Dim subReport As SubReportInfos
                subReport = CType(Me.m_SubReports(C.Name), SubReportInfos)
                If subReport Is Nothing Then subReport = New SubReportInfos

                If SolutionVisible = False Then
                    subReport.CaptionKey = ""
                    Me.m_SubReports(C.Name) = subReport
                End If
                C.Visible = SolutionVisible
                If subReport.CaptionKey <> "" Then C.Visible = subReport.Checked
            End If
            C = Section.Controls("SR_SolutionDescription")
            If C Is Nothing = False Then
                Dim subReport As SubReportInfos
                subReport = CType(Me.m_SubReports(C.Name), SubReportInfos)
                If subReport Is Nothing Then subReport = New SubReportInfos

                If SolutionVisible = False Then
                    subReport.CaptionKey = ""
                    Me.m_SubReports(C.Name) = subReport
                End If
                C.Visible = SolutionVisible
                If subReport.CaptionKey <> "" Then C.Visible = subReport.Checked
            End If

        End Sub

    End Class

    Public Class DataHelpdeskReport
        Inherits DataHelpdeskBaseReport

        Protected Overrides Sub OnBeforeGetData()

            ' In design mode the case ID placeholder becomes 0 in both queries, so they run
            ' without a real case. Replace with start 1 and count -1 replaces every occurrence,
            ' matched case-insensitively.
            If Me.ReportEngine.InDesignMode Then
                'Keep request as small as possible
                Me.SQLMaster = Replace(Me.SQLMaster, "[{Case_Case_ID}]", "0", 1, -1, CompareMethod.Text)
                Me.SQLDetail = Replace(Me.SQLDetail, "[{Case_Case_ID}]", "0", 1, -1, CompareMethod.Text)
            End If

        End Sub

    End Class


    Public Class HelpdesksSubreport
        Inherits ReportBase

        Public Sub New(ByVal R As ReportEngine)
            MyBase.New(R)

        End Sub

        ''' <summary>
        ''' The Detail section recolours its text controls, and GroupFooter3 hides itself when it
        ''' has no remarks; other sections are left unchanged.
        ''' </summary>
        Protected Overrides Sub OnFormat(Section As ARSections.ARSection)
            Dim C As ARControls.ARControl

            Select Case Section.Name
                Case "Detail"
                    C = Section.Controls("DETAIL_StatusID")
                    ' DETAIL_StatusID holds the status item's GUID as a string. It is turned into
                    ' an item ID to look up that item's grid rule, whose FontColor becomes the row
                    ' colour, or black when there is no rule.
                    If C IsNot Nothing AndAlso C.Value IsNot Nothing Then
                        Dim ID = Me.ReportEngine.Portal.GetItemIDbyGUID(CType(C.Value, String))
                        Dim Rule = Me.ReportEngine.Portal.GridItemRules.GetItemRule(ID)
                        Dim uFor As Color
                        If Not Rule Is Nothing Then
                            uFor = Rule.FontColor
                        Else
                            uFor = Color.Black
                        End If

                        ' Every TextBox, RichTextBox and Label in the detail section takes the
                        ' colour, so the whole row shows the status colour; other control types
                        ' keep their colour.
                        For i As Integer = 0 To Section.Controls.Count - 1
                            C = Section.Controls(i)
                            If TypeOf C.InnerControl Is GrapeCity.ActiveReports.SectionReportModel.TextBox OrElse TypeOf C.InnerControl Is GrapeCity.ActiveReports.SectionReportModel.RichTextBox OrElse TypeOf C.InnerControl Is GrapeCity.ActiveReports.SectionReportModel.Label Then
                                C.ForeColor = uFor
                            End If
                        Next
                    End If
                Case "GroupFooter3"
                    'DEF 2066
                    C = Section.Controls("DETAIL_Remarks")
                    If C IsNot Nothing Then
                        ' The footer prints only when the remarks control has text.
                        Section.Visible = C.Text <> ""
                    End If

            End Select

        End Sub

    End Class

    Public Class DataHelpdesksSubreport
        Inherits DataBinder

        Protected Overrides Sub OnGettingSQL()
            ' This applies only to a subreport that has a detail query. The filter is appended
            ' with AND, so SQLDetail must already end in a condition it can extend. The parent's
            ' linking field name decides which case column is compared to [{ReportSubQuery}],
            ' which stays a placeholder in the SQL. A name matches either exactly or by suffix, so
            ' "Invoice_Account_ID" also selects the Case_Account_ID filter. An empty name or an
            ' unknown name leaves the query unchanged.
            If Me.ReportEngine.IsSubReport = True AndAlso Me.SQLDetail <> "" Then
                Dim key As String = DataBinder.GetDataFieldStructure(Me.ReportEngine.SubReportProperties.SubQueryDataField).FieldName
                If key = "" Then
                    Exit Sub
                End If
                'DEF 4189
                If key = "Account_ID" OrElse key.EndsWith("_Account_ID") Then
                    Me.SQLDetail &= " AND Case_Account_ID = [{ReportSubQuery}]"
                ElseIf key = "AccountContact_ID" OrElse key.EndsWith("_AccountContact_ID") Then
                    Me.SQLDetail &= " AND Case_AccountContact_ID = [{ReportSubQuery}]"
                ElseIf key = "Personnel_ID" OrElse key.EndsWith("_Personnel_ID") Then
                    Me.SQLDetail &= " AND Case_Personnel_ID = [{ReportSubQuery}]"
                ElseIf key = "PersonnelContact_ID" OrElse key.EndsWith("_PersonnelContact_ID") Then
                    ' A PersonnelContact key appends only a space, so the detail query is not
                    ' narrowed.
                    Me.SQLDetail &= " "
                ElseIf key = "Activity_ID" OrElse key.EndsWith("_Activity_ID") Then
                    ' Activity keys match cases attached to the activity, or the case whose ID
                    ' equals the [{Activity_Item_ID}] placeholder value.
                    Me.SQLDetail &= " AND ((Case_Item_ID = [{ReportSubQuery}] OR Case_ID=[{Activity_Item_ID}]) )"
                ElseIf key = "Product_ID" OrElse key.EndsWith("_Product_ID") Then
                    Me.SQLDetail &= " AND Case_Product_ID = [{ReportSubQuery}]"
                ElseIf key = "Discussion_ID" OrElse key.EndsWith("_Discussion_ID") Then
                    Me.SQLDetail &= " AND ( Case_Item_ID = [{ReportSubQuery}] )"
                ElseIf key = "Document_ID" OrElse key.EndsWith("_Document_ID") Then
                    Me.SQLDetail &= " AND Case_Item_ID = [{ReportSubQuery}]"
                ElseIf key = "Case_ID" OrElse key.EndsWith("_Case_ID") Then
                    ' For a case parent this lists the same case family: cases headed by the
                    ' [{Case_Case_ID}] value, child cases of the parent, and the head case itself,
                    ' but never the parent case.
                    Me.SQLDetail &= " AND ((((Case_Case_ID IS NOT NULL AND Case_Case_ID = [{Case_Case_ID}]) OR Case_Case_ID = [{ReportSubQuery}] OR Case_ID = [{Case_Case_ID}] ) AND Case_ID <> [{ReportSubQuery}]))"
                ElseIf key = "Project_ID" OrElse key.EndsWith("_Project_ID") Then
                    Me.SQLDetail &= " AND Case_Project_ID = [{ReportSubQuery}]"
                End If
            End If

        End Sub

    End Class


    Public Class ParticipantsSubreport
        Inherits ReportBase

        Public Sub New(ByVal R As ReportEngine)
            MyBase.New(R)

        End Sub

    End Class

    Public Class DataParticipantsSubreport
        Inherits DataBinder

        ''' <summary>
        ''' The detail table is built here rather than from SQLDetail. It is created or emptied,
        ''' given two columns, and filled with one row per participant of the case whose ID arrives
        ''' as SubQueryPropValue.
        ''' </summary>
        Protected Overrides Sub OnGettingData()

            If TableDetail Is Nothing Then
                TableDetail = New Table
            Else
                TableDetail.Clear()
            End If
            TableDetail.Columns.Add("CaseRel_BOID", DataTypeEnum.tLong)
            TableDetail.Columns.Add("CaseRel_Text", DataTypeEnum.tString)

            Dim item = ReportEngine.BusinessItem
            Dim caseid As Long = CType(Me.ReportEngine.SubReportProperties.SubQueryPropValue, Long)
            Dim sql As String = $"SELECT Case_ID, Case_Case_ID, Case_AssignedFrom_Personnel_ID, Case_AssignedTo_Personnel_ID FROM terpCases WHERE Case_ID={caseid}"

            Dim tb As Table = item.Portal.GetTable(sql)
            ' If no case matches, the table stays empty. The three UNION parts collect, in SortKey
            ' order: the case sender (1); the assignees of other cases in the same family, leaving
            ' out the current case and its receiver (2); and the account contacts related to the
            ' case (3). UNION also drops exact duplicate rows. When Case_Case_ID is 0, part 2
            ' covers only the current case's child cases.
            If tb Is Nothing = False AndAlso tb.RowCount > 0 Then
                Dim Sender As Long = CType(tb.GetValue(0, "Case_AssignedFrom_Personnel_ID"), Long)
                Dim CaseContextID As Long = CType(tb.GetValue(0, "Case_ID"), Long)
                Dim CaseHead As Long = CType(tb.GetValue(0, "Case_Case_ID"), Long)
                Dim Receiver As Long = CType(tb.GetValue(0, "Case_AssignedTo_Personnel_ID"), Long)
                Dim sql2 As String = "" &
                        $"SELECT Personnel_BOID, Personnel_Salutation, Personnel_Title, Personnel_FirstName, Personnel_MiddleName, " &
                        $"Personnel_LastName, Personnel_Phone1, Personnel_Mobile1, 1 AS SortKey " &
                        $"FROM terpPersonnels " &
                        $"WHERE Personnel_ID={Sender} " &
                        $" UNION " &
                        $"SELECT Personnel_BOID, Personnel_Salutation, Personnel_Title, Personnel_FirstName, Personnel_MiddleName, " &
                        $"Personnel_LastName, Personnel_Phone1, Personnel_Mobile1, 2 AS SortKey " &
                        $"FROM terpCases " &
                        $"INNER JOIN terpPersonnels ON Case_assignedTo_Personnel_ID=Personnel_ID " &
                        $"WHERE (((Case_ID = {CaseHead} OR Case_Case_ID = {CaseHead} ) AND {CaseHead}<>0) OR (Case_Case_ID={CaseContextID})) AND Case_ID<>{CaseContextID} AND Personnel_ID<>{Receiver} " &
                        $" UNION " &
                        $"SELECT AccountContact_BOID AS Personnel_BOID, AccountContact_Salutation AS Personnel_Salutation, AccountContact_Title AS Personnel_Title, AccountContact_FirstName AS Personnel_FirstName, AccountContact_MiddleName AS Personnel_MiddleName, " &
                        $"AccountContact_LastName AS Personnel_LastName, AccountContact_Phone1 AS Personnel_Phone1, AccountContact_Mobile1 AS Personnel_Mobile1, 3 AS SortKey " &
                        $"FROM terpItemsRelations " &
                        $"INNER JOIN terpAccountsContacts ON AccountContact_ID=ItemRelation_Second_Item_ID WHERE ItemRelation_First_Item_ID = {CaseContextID} " &
                        $"ORDER BY SortKey, Personnel_LastName, Personnel_FirstName"
                Dim tb2 As Table = item.Portal.GetTable(sql2)
                If tb2 Is Nothing = False Then
                    For i As Integer = 0 To tb2.RowCount - 1
                        Dim tot As String = CType(tb2.GetValue(i, "Personnel_LastName"), String)
                        ' Each line is built as last name and first name, then the mobile number
                        ' or, when that is empty, the phone number, and the sender gets " (i)".
                        ' Example: last name "Doe", first name "Ann", no mobile, phone "123" and
                        ' SortKey 1 give "Doe Ann,  123 (i)".
                        If CType(tb2.GetValue(i, "Personnel_FirstName"), String) > "" Then
                            tot += Space(1) & CType(tb2.GetValue(i, "Personnel_FirstName"), String)
                        End If
                        If CType(tb2.GetValue(i, "Personnel_Mobile1"), String) > "" Then
                            tot += $",  {CType(tb2.GetValue(i, "Personnel_Mobile1"), String)}"
                        ElseIf CType(tb2.GetValue(i, "Personnel_Phone1"), String) > "" Then
                            tot += $",  {CType(tb2.GetValue(i, "Personnel_Phone1"), String)}"
                        End If
                        tot &= IIf(tb2.GetValue(i, "SortKey") = 1, " (i)", "")

                        ' Adds one row and then writes to index RowCount - 1, which is the row
                        ' just added.
                        TableDetail.Rows.Add(1)
                        TableDetail.SetValue(TableDetail.RowCount - 1, "CaseRel_BOID", CType(tb2.GetValue(i, "Personnel_BOID"), Long))
                        TableDetail.SetValue(TableDetail.RowCount - 1, "CaseRel_Text", tot)
                    Next
                End If
            End If

        End Sub

    End Class


End Namespace
