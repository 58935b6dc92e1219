Namespace Reports.ActiveReport.Reports.Helpdesk
    Partial Public Class HelpdeskReport
        ''' <summary>
        ''' The business object groups OnFormat tests. Their GUIDs are not in the tree; an empty GUID
        ''' matches no object, so every discussion gets the solution subreports.
        ''' </summary>
        Private NotInheritable Class ItemGroups
            Friend Const CaseWorkflowDiscussion As String = ""
            Friend Const SolutionDiscussions As String = ""
        End Class
    End Class
End Namespace
