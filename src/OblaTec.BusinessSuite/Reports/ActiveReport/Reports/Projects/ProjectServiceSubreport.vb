' Project service subreport that adjusts only GroupFooter1. After base formatting, every control
' whose name starts with "BC_" is shown or hidden as a group, depending on whether the Currency
' and BC_Currency values differ.
Namespace Reports.ActiveReport.Reports.Projects
	Public Class ProjectServiceSubreport

		Inherits ReportBase

		'**************************************************************************************************
		'** Constructor 
		'**************************************************************************************************

		Sub New(ByVal R As ReportEngine)
			MyBase.New(R)
		End Sub

		'**************************************************************************************************
		'** Called before a section is printed
		'**************************************************************************************************

		Protected Overrides Sub OnFormat(ByVal Section As ReportBase.ARSections.ARSection)

			MyBase.OnFormat(Section)

			Select Case Section.Name
				Case "GroupFooter1"
					Dim SubTotalFooterSection As ReportBase.ARSections.ARSection = Section
					Dim CurrencyControl As ReportBase.ARControls.ARControl = SubTotalFooterSection.Controls()("Currency")
					Dim BaseCurrencyControl As ReportBase.ARControls.ARControl = SubTotalFooterSection.Controls()("BC_Currency")
					' The currencies are compared as text. BC_ controls are shown when the
					' currencies differ and hidden when they are equal.
					Dim ShowBaseCurrency As Boolean = CStr(CurrencyControl.Value) <> CStr(BaseCurrencyControl.Value)
					' BC_Currency matches the prefix too, so the base currency label is hidden
					' along with its amounts.
					For i As Integer = 0 To SubTotalFooterSection.Controls().Count() - 1
						Dim SubTotalFooterControl As ReportBase.ARControls.ARControl = SubTotalFooterSection.Controls()(i)
						If SubTotalFooterControl.Name.StartsWith("BC_") Then
							SubTotalFooterControl.Visible = ShowBaseCurrency
						End If
					Next
			End Select

		End Sub

	End Class
End Namespace
