Imports OblaTec.BW2Browser.Controls

Namespace BusinessObjects
    Partial Public Class BrowseLayoutItem

        ''' <summary>
        ''' The fields the search text is looked for in, in order: the fields the find format shows
        ''' ([{Field}] placeholders), lower-cased, each once; none without a find format.
        ''' </summary>
        Private Function GetFindFields() As String()
            If String.IsNullOrEmpty(Me.m_FindFormat) Then Return New String() {}
            Dim fields As New List(Of String)
            For Each m As Text.RegularExpressions.Match In Text.RegularExpressions.Regex.Matches(Me.m_FindFormat, "\[\{(\w+)\}\]")
                Dim field As String = m.Groups(1).Value.ToLower(Globalization.CultureInfo.InvariantCulture)
                If Not fields.Contains(field) Then fields.Add(field)
            Next
            Return fields.ToArray()
        End Function

        ''' <summary>
        ''' Restricts the grid's rows by the validation rule and the search rule together (each
        ''' only when given); with Refresh the grid reloads its data at once.
        ''' </summary>
        Private Sub SetWherePart(ByVal SearchRule As String, ByVal ValidationRuleSQL As String, ByVal Refresh As Boolean)
            Dim tg As TreeGrid = BrowseItem.FindTreeGrid(Me.Host)
            If tg Is Nothing Then Return
            Dim parts As New List(Of String)
            If Not String.IsNullOrEmpty(ValidationRuleSQL) Then parts.Add("(" & ValidationRuleSQL & ")")
            If Not String.IsNullOrEmpty(SearchRule) Then parts.Add("(" & SearchRule & ")")
            tg.SQLWhereInvisible = String.Join(" AND ", parts)
            If Refresh Then tg.RefreshData()
        End Sub

    End Class
End Namespace
