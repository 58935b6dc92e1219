Namespace Reports.ActiveReport.Reports.Purchase
Public Class DataPurchaseDocumentsSubreport
    Inherits DataBinder
    Protected Overrides Sub OnGettingSQL()
        ' Runs only for a subreport with detail SQL; the appended clauses assume that SQL already
        ' ends inside a WHERE condition.
        If Me.ReportEngine.IsSubReport AndAlso Me.SQLDetail <> "" Then
            'Report subreport inside report carries this as given with the report
            'Remark 1: SubReport Detail SQL has token {ReportSubQuery}
            'Remark 2: Returns automatically only the columns that are used on the report except if SELECT *
            Dim SubQueryPropName As String = DataBinder.GetDataFieldStructure(Me.ReportEngine.SubReportProperties.SubQueryDataField).FieldName

            ' The link field's name picks the filtered column; an empty name leaves the SQL
            ' unchanged.
            If SubQueryPropName <> "" Then
                If (SubQueryPropName = "Account_ID") OrElse SubQueryPropName.EndsWith("_Account_ID") Then
                    'Link by Account_ID
                    'Filter on Account
                    Me.SQLDetail = Me.SQLDetail & " AND PurchaseDocument_Account_ID = [{ReportSubQuery}]"
                ElseIf (SubQueryPropName = "AccountContact_ID") OrElse SubQueryPropName.EndsWith("_AccountContact_ID") Then
                    'Link by AccountContact_ID
                    'Filter on AccountContact
                    Me.SQLDetail = Me.SQLDetail & " AND PurchaseDocument_AccountContact_ID = [{ReportSubQuery}]"
                Else
                    ' Any other link field fails here rather than running the query without a
                    ' filter.
                    Throw New ArgumentException("Unsupported SubQueryPropName")
                End If
                ' Added after the filter so ORDER BY stays the last clause.
                Me.SQLDetail = Me.SQLDetail & Environment.NewLine & "ORDER BY PurchaseDocument_BOID"
            End If
        End If
    End Sub
End Class
End Namespace
