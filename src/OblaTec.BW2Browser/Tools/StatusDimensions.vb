' Gathers shared string constants, each equal to its own name in lowercase, so that code referring
' to these statuses spells them through one place.
Namespace Tools
	Public Module StatusDimensions
		''' <summary>
		''' Public Const values are copied into calling code when it is compiled, so changing a
		''' string here only reaches callers once they are rebuilt.
		''' </summary>
		Public Const ActivityStatusActive As String = "activitystatusactive"
		Public Const ActivityStatusInactive As String = "activitystatusinactive"
		Public Const CaseStatusActive As String = "casestatusactive"
		Public Const CaseTaskStatusActive As String = "casetaskstatusactive"
		Public Const ProjectTaskStatusActive As String = "projecttaskstatusactive"
		Public Const ProjectTaskStatusAllowServices As String = "projecttaskstatusallowservices"
		Public Const ProjectStatusActive As String = "projectstatusactive"
		Public Const ProjectStatusAllowServices As String = "projectstatusallowservices"
		Public Const SalesStatusSales As String = "salesstatussales"
		Public Const SalesStatusDebtor As String = "salesstatusdebtor"
		Public Const SalesStatusReleased As String = "salesstatusreleased"
		Public Const SalesStatusDebtorActive As String = "salesstatusdebtoractive"
		Public Const RecurrenceStatusActive As String = "recurrencestatusactive"
		Public Const RecurrenceStatusInactive As String = "recurrencestatusinactive"
		''' <summary>
		''' The name says Result rather than Status, yet the value still mirrors the name.
		''' </summary>
		Public Const OpportunityResultActive As String = "opportunityresultactive"

		Public Const RouteplanStatusActive As String = "routeplanstatusactive"
	End Module
End Namespace
