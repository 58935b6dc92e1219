' Narrows the detail SQL of a projects subreport to the parent record's account or account
' contact, then sorts the result by Project_BOID.
Imports OblaTec.BW2Browser

Namespace Reports.ActiveReport.Reports.Projects
Public Class DataProjectsSubreport
    Inherits DataBinder


#Region " SET SQL STATEMENT "

    Protected Overrides Sub OnGettingSQL()
        ' Changes only a subreport whose detail SQL statement is not empty.
        If ReportEngine.IsSubReport AndAlso SQLDetail = "" = False Then

            Dim SubQueryPropName As String = _
                DataBinder.GetDataFieldStructure(ReportEngine.SubReportProperties.SubQueryDataField).FieldName

            If SubQueryPropName = "" Then Exit Sub

            ' Fields named Account_ID or ending in _Account_ID add a templated project-accounts
            ' condition. Contact fields compare Project_AccountContact_ID with the subquery value,
            ' and any other field raises ArgumentException.
            If SubQueryPropName = "Account_ID" OrElse SubQueryPropName.EndsWith("_Account_ID") Then
                SQLDetail &= " AND ([{SQLTemplate.Projects.WhereProjectAccounts}])"
            ElseIf SubQueryPropName = "AccountContact_ID" OrElse SubQueryPropName.EndsWith("_AccountContact_ID") Then
                SQLDetail &= " AND Project_AccountContact_ID = [{ReportSubQuery}]"
            Else
                Throw New ArgumentException("Unsupported SubQueryPropName")
            End If

            ' ORDER BY is appended after every added condition so that it ends the statement.
            SQLDetail = SQLDetail & Environment.NewLine & "ORDER BY Project_BOID"
        End If

    End Sub


#End Region

End Class
End Namespace
