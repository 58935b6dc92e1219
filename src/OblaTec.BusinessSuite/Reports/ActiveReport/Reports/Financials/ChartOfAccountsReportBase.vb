' Shared base for chart-of-accounts style reports that styles each Detail row by its place in the
' account hierarchy. OnFormat counts Detail rows since the last report header and looks up the
' section's level, structure, account and type controls. It also gathers the text and value
' control lists named by the overridable name methods, then passes code, row count, grouping flag
' and level to OnFormatDetail. OnFormatDetail decides whether structure or account is shown and
' applies a font and height per level through SetControlProperties. Derived reports extend the
' name lists or override the level and formatting hooks.
Option Explicit On
Imports OblaTec.BusinessSuite.Reports.Misc
Imports OblaTec.BW2Browser.Tools
Imports Nortavex.Business

Namespace Reports.ActiveReport.Reports.Financials

    Public MustInherit Class ChartOfAccountsReportBase
        Inherits ReportBase

        ''' <summary>
        ''' Controls of the Detail section being formatted. They are reassigned on every Detail pass
        ''' and read by OnFormatDetail.
        ''' </summary>
        Protected m_cLevel As ReportBase.ARControls.ARControl
        Protected m_cDetailLevel As ReportBase.ARControls.ARControl
        Protected m_cStructure As ReportBase.ARControls.ARControl
        Protected m_cAccount As ReportBase.ARControls.ARControl
        Protected m_cBoid As ReportBase.ARControls.ARControl
        ''' <summary>
        ''' Number of Detail rows formatted since the last ReportHeader. It lets the first level-1
        ''' heading use a smaller height.
        ''' </summary>
        Protected count As Integer = 0

        ''' <summary>
        ''' Refreshed on each Detail pass from the name lists, so SetControlProperties acts on the
        ''' current section's controls.
        ''' </summary>
        Private textControls As List(Of ARControls.ARControl)
        Private valueControls As List(Of ARControls.ARControl)

        ''' <summary>
        ''' Row heights per hierarchy level, passed through CmToInch. Level 0 is the reduced height
        ''' for a level-1 heading on the first Detail row.
        ''' </summary>
        Protected heightLevel0 As Single = CmToInch(0.5F)
        Protected heightLevel1 As Single = CmToInch(1.5F)
        Protected heightLevel2 As Single = CmToInch(1.0F)
        Protected heightLevel3 As Single = CmToInch(0.7F)
        Protected heightLevelSmall As Single = CmToInch(0.3F)

        Protected fontLevel1 As New Drawing.Font("Arial", 10, Drawing.FontStyle.Bold)
        Protected fontLevel2 As New Drawing.Font("Arial", 9, Drawing.FontStyle.Bold)
        Protected fontLevel3 As New Drawing.Font("Arial", 8, Drawing.FontStyle.Bold)
        Protected fontLevelSmall As New Drawing.Font("Arial", 8, Drawing.FontStyle.Regular)

        Sub New(ByVal R As ReportEngine)
            MyBase.New(R)
        End Sub

        Protected Overrides Sub OnFormat(ByVal Section As ReportBase.ARSections.ARSection)
            Select Case Section.Name
                Case "ReportHeader"
                    ' Restarts the row count at each report header, so count is 1 on the first
                    ' Detail row after it.
                    count = 0
                    Exit Sub
                Case "Detail"
                    count += 1
                Case Else
                    Exit Sub
            End Select

            m_cLevel = Section.Controls("DETAIL_Level")
            m_cDetailLevel = Section.Controls("DETAIL_DetailLevel")
            m_cStructure = Section.Controls("DETAIL_Structure")
            m_cAccount = Section.Controls("DETAIL_Account")
            m_cBoid = Section.Controls("DETAIL_BOID")

            textControls = GetControls(Section, GetTextControlNames())
            valueControls = GetControls(Section, GetValueControlNames())

            If (Not m_cLevel Is Nothing) AndAlso (Not m_cStructure Is Nothing) AndAlso (Not m_cAccount Is Nothing) Then
                Dim level As Integer = 0
                Dim isGrouping As Boolean = False

                Dim code As String
                If Not m_cBoid Is Nothing Then
                    ' Grouping and formula rows count as headings; every other object type is
                    ' shown as an account.
                    isGrouping = (CLng(m_cBoid.Value) = Constants.Finance.Objects.GeneralLedgerGrouping.Id _
                                                    OrElse CLng(m_cBoid.Value) = Constants.Finance.Objects.GeneralLedgerFormula.Id)
                Else
                    ' A Detail section without a DETAIL_BOID control is rejected, because the
                    ' grouping decision depends on it.
                    Throw New ArgumentException("NO BOID")
                End If

                ' Every named control must wrap a TextBox; otherwise DirectCast throws
                ' InvalidCastException.
                SetTextBoxVerticalAlignmet(textControls)
                SetTextBoxVerticalAlignmet(valueControls)

                If Not m_cLevel.Value Is Nothing Then
                    code = Trim(CStr(m_cLevel.Value))
                End If

                If Not m_cDetailLevel.Value Is Nothing Then
                    ' Maps the level dimension ID to a numeric hierarchy level. A result below 1
                    ' triggers the code-length fallback in OnFormatDetail.
                    level = GetDetailLevel(CLng(m_cDetailLevel.Value))
                End If

                OnFormatDetail(code, count, isGrouping, level)
            End If

        End Sub

        Protected Overridable Overloads Function GetDetailLevel(ByVal levelDimensionId As Long) As Integer
            Return ChartOfAccountsHelper.GetChartOfAccountsLevel(levelDimensionId)
        End Function

        Protected Overridable Function GetTextControlNames() As List(Of String)
            Dim res As New List(Of String)
            res.AddRange((New String() {"DETAIL_Level",
                                                "DETAIL_Structure",
                                                "DETAIL_Account"}).ToList)
            Return res
        End Function

        Protected Overridable Function GetValueControlNames() As List(Of String)
            Return New List(Of String)
        End Function

        Protected Overridable Overloads Sub OnFormatDetail(ByVal code As String, ByVal count As Integer, ByVal isGrouping As Boolean, ByVal level As Integer)
            ' For an empty code, both columns are hidden and the small style is applied. With a
            ' level below 1 this style stays, because level 0 matches no case in the Select below.
            If String.IsNullOrEmpty(code) Then
                m_cStructure.Visible = False
                m_cAccount.Visible = False
                SetControlProperties(fontLevelSmall, fontLevelSmall, heightLevelSmall)
            End If

            ' Fallback when no detail level is known: codes of up to three characters are
            ' groupings, and the code length is the level. Example: code "42" gives level 2 and
            ' the level-2 style, while code "4200" is not a grouping and gets the small style.
            If level < 1 Then
                isGrouping = Len(code) <= 3
                level = Len(code)
            End If

            m_cStructure.Visible = isGrouping
            m_cAccount.Visible = Not isGrouping

            If isGrouping Then
                Select Case level
                    Case Is > 2
                        SetControlProperties(fontLevel3, fontLevel3, heightLevel3)
                    Case 2
                        SetControlProperties(fontLevel2, fontLevel2, heightLevel2)
                    Case 1
                        ' A level-1 heading on the first Detail row uses heightLevel0 (0.5 cm)
                        ' instead of heightLevel1 (1.5 cm).
                        If count > 1 Then
                            SetControlProperties(fontLevel1, fontLevel1, heightLevel1)
                        Else
                            SetControlProperties(fontLevel1, fontLevel1, heightLevel0)
                        End If
                End Select
            Else
                SetControlProperties(fontLevelSmall, fontLevelSmall, heightLevelSmall)
            End If
        End Sub

        Private Function GetControls(ByVal Section As ReportBase.ARSections.ARSection, ByVal controlNames As List(Of String)) As List(Of ARControls.ARControl)
            Dim returnedControls As New List(Of ReportBase.ARControls.ARControl)
            For Each name As String In controlNames
                returnedControls.Add(Section.Controls(name))
            Next
            Return returnedControls
        End Function

        Private Sub SetTextBoxVerticalAlignmet(ByVal controls As List(Of ReportBase.ARControls.ARControl))
            For Each ctrl As ReportBase.ARControls.ARControl In controls
                DirectCast(ctrl.InnerControl, GrapeCity.ActiveReports.SectionReportModel.TextBox).VerticalAlignment = GrapeCity.ActiveReports.Drawing.VerticalTextAlignment.Middle
            Next
        End Sub

        Private Overloads Sub SetControlProperties(ByVal controls As List(Of ReportBase.ARControls.ARControl), ByVal font As Drawing.Font, ByVal height As Single)
            For Each ctrl As ReportBase.ARControls.ARControl In controls
                ctrl.Font = font
                ctrl.Height = height
            Next
        End Sub

        ''' <summary>
        ''' Text controls take fontlevel and value controls take fontlevelSaldo, both with the same
        ''' height.
        ''' </summary>
        Protected Overridable Overloads Sub SetControlProperties(ByVal fontlevel As Drawing.Font, ByVal fontlevelSaldo As Drawing.Font, ByVal height As Single)
            SetControlProperties(textControls, fontlevel, height)
            SetControlProperties(valueControls, fontlevelSaldo, height)
        End Sub

    End Class

End Namespace
