Imports OblaTec.BW2Browser.baseclasses.Reports.ActiveReportsBase
Imports OblaTec.BW2Browser.Reports.ActiveReportsBase
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Controls.BaseControls
Imports OblaTec.BW2Global
Imports Nortavex.Business.Objects
Imports Nortavex.Controls.Engine
Imports OblaTec.BW2Browser
Imports OblaTec.BW2Browser.Controls
Imports OblaTec.BW2Client.Core
Imports OblaTec.BW2Browser.Interfaces
Imports OblaTec.BusinessSuite.Financials
Imports OblaTec.BW2Browser.OrgChart
Imports Nortavex.Business
Imports OblaTec.Base.BaseControls
Imports OblaTec.Base.baseclasses.Reports.ActiveReportsBase
Imports OblaTec.Base.Interfaces
Imports OblaTec.BW2Browser.Tools
Imports Nortavex.Business.QueryBuilder.Filters
Imports GrapeCity.ActiveReports.SectionReportModel
Imports ARControl = OblaTec.Base.baseclasses.Reports.ActiveReportsBase.ReportBase.ARControls.ARControl


Namespace Reports.ActiveReport.Reports.Financials
''' <summary>
''' Lays out each detail row of an account-structure report by level: only the controls for the
''' row's level stay visible, and they are shifted so that level's anchor lands on the topmost
''' anchor in the section. The level comes from GetDetailLevel, which derived reports may override,
''' and is capped at 3 for general-ledger grouping rows. Control names drive the layout: a "LEVELn_"
''' prefix selects the level, a name ending in "_ANCHOR" marks a position, and a name ending in
''' "pagebreak" marks a break that is enabled only while visible.
''' </summary>
Public Class AccountStructureReport
    Inherits ReportBase


#Region "Form/Terminate"
    Public Sub New(ByVal R As ReportEngine)
        MyBase.New(R)
    End Sub
#End Region

#Region "Private Fields"
    Private m_cLevel As ARControls.ARControl
    Private m_cStructure As ARControls.ARControl
    Private m_cAccount As ARControls.ARControl
#End Region

    ''' <summary>
    ''' Holds the DETAIL_BOID control of the row being formatted; being protected, derived reports
    ''' can read it as well.
    ''' </summary>
    Protected m_cBoid As ARControls.ARControl

#Region "Protected Methods"
    Protected Overrides Sub OnFormat(ByVal Section As ARSections.ARSection)
        ' Static, so it counts detail rows across calls for this report instance; only whether it
        ' exceeds 1 is used, for CanShrink.
        Static liRecordCounter As Integer = 0
        Select Case Section.Name
            Case "Detail"
                liRecordCounter += 1
                m_cLevel = Section.Controls("txtDetailLevel")
                m_cLevel.ForeColor = Color.White
                m_cBoid = Section.Controls("DETAIL_BOID")

                Dim liCurrentLevel As Integer
                If m_cLevel IsNot Nothing AndAlso m_cLevel.Value IsNot Nothing Then
                    ' The level stays 0 when the level control or its value is missing, which
                    ' selects the "LEVEL0_" prefix.
                    liCurrentLevel = GetDetailLevel(CLng(m_cLevel.Value))

                    'LEVEL 4 muss sofort unterdrückt werden!
                    If liCurrentLevel > 3 AndAlso m_cBoid IsNot Nothing AndAlso CLng(m_cBoid.Value) = Nortavex.Business.Constants.Finance.Objects.GeneralLedgerGrouping.Id Then
                        liCurrentLevel = 3
                    End If
                End If

                Dim lsLevelCurrent As String = "LEVEL" & liCurrentLevel & "_"

                'ANCHORS: Die Position bestimmt, um wieviele twips alle Controls nach unten verschoben
                'werden müssen.
                Dim cTopMostAnchor As ARControls.ARControl = Nothing
                For i As Integer = 0 To Section.Controls.Count() - 1
                    Dim c As ARControls.ARControl = Section.Controls(i)
                    If c.Name.EndsWith("_ANCHOR") Then
                        ' The anchor with the smallest Top wins; on a tie the first one found is
                        ' kept.
                        If cTopMostAnchor Is Nothing OrElse cTopMostAnchor.Top > c.Top Then
                            cTopMostAnchor = c
                        End If
                    End If
                Next

                ' Hier muss auch level 7 berücksichtigt bleiben, da im RT anhand der BOID vor jede 
                ' Bezeichnung ein Zahlenwert eingetragen wird.
                ' Aus diesem Grunde hat der Name der Textbox z.B. die Bezeichnung TextLevel7_mittel usw.
                Dim lcCurrentAnchor As ARControls.ARControl = Section.Controls(lsLevelCurrent & "ANCHOR")

                Dim liMoveTwips As Single = 0.0
                If cTopMostAnchor IsNot Nothing AndAlso lcCurrentAnchor IsNot Nothing Then
                    ' The result is zero or negative, since the topmost anchor is never lower:
                    ' anchors at Top 0.25 and, for LEVEL3, 1.0 give a shift of −0.75, moving the
                    ' level's controls up. If either anchor is missing, nothing moves.
                    liMoveTwips = CSng(cTopMostAnchor.Top - lcCurrentAnchor.Top)
                End If

                For i As Integer = 0 To Section.Controls.Count() - 1
                    Dim c As ARControls.ARControl = Section.Controls(i)
                    ' Visible are controls with the level prefix, names starting with "_", and
                    ' names without any underscore; all others are hidden for this row.
                    c.Visible = c.Name.StartsWith(lsLevelCurrent) OrElse c.Name.StartsWith("_") OrElse c.Name.IndexOf("_") < 0
                    If c.Visible Then
                        If cTopMostAnchor IsNot Nothing AndAlso lcCurrentAnchor IsNot Nothing Then
                            ' The shift is added to each control's current Top every time a row is
                            ' formatted.
                            c.Top = c.Top + liMoveTwips
                            Dim loTextBox As GrapeCity.ActiveReports.SectionReportModel.TextBox = TryCast(c.InnerControl, GrapeCity.ActiveReports.SectionReportModel.TextBox)
                            If loTextBox IsNot Nothing Then
                                loTextBox.VerticalAlignment = GrapeCity.ActiveReports.Drawing.VerticalTextAlignment.Middle
                            End If
                            ' Holds for levels 0 to 9: the first detail row may shrink, later rows
                            ' may not.
                            If Len(CStr(liCurrentLevel)) = 1 Then
                                If liRecordCounter > 1 Then
                                    c.CanShrink = False
                                Else
                                    c.CanShrink = True
                                End If
                            End If
                        End If
                    End If

                    ' A control whose text begins with "_" is hidden even when its name matched
                    ' the level.
                    If c.Text <> "" AndAlso c.Text.StartsWith("_") Then
                        c.Visible = False
                    End If

                    If c.Name.EndsWith("pagebreak", StringComparison.InvariantCultureIgnoreCase) Then
                        ' Runs after the text rule, so a break whose text starts with "_" is
                        ' disabled too.
                        CType(c.InnerControl, GrapeCity.ActiveReports.SectionReportModel.PageBreak).Enabled = c.Visible
                    End If
                Next
        End Select
    End Sub

    ''' <summary>
    ''' Liefert standardmäßig das Ebenen-Level eines Konto zurück, das einer Dimensionen Id entspricht.
    ''' Wenn passend, die oberste Ebene 1 zurück.
    ''' </summary>
    Protected Overridable Function GetDetailLevel(levelDimensionId As Long) As Integer
        ' OnFormat passes the numeric value of txtDetailLevel here and then applies the
        ' general-ledger cap to the result.
        Return ChartOfAccountsHelper.GetChartOfAccountsLevel(levelDimensionId)
    End Function

#End Region

#Region "Private Procedures"
    Private Sub SetControlProperties(ByVal fontlevel As Font, ByVal height As Single)
        m_cLevel.Font = fontlevel
        m_cAccount.Font = fontlevel
        m_cStructure.Font = fontlevel

        m_cLevel.Height = height
        m_cAccount.Height = height
        m_cStructure.Height = height
    End Sub

#End Region

End Class
End Namespace
