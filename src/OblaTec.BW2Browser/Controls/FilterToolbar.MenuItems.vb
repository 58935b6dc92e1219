Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Tools

Namespace Controls

    Partial Public Class FilterToolbar

        ''' <summary>
        ''' Rebuilds the entries of menu miKey from the filters in coll, in list order. Each entry
        ''' is keyed miKey:index and carries its filter as "FilterData" (read back on click) and
        ''' whether its caption is shown on the toolbar ("ShowCaption"). The caption is the
        ''' filter's caption, else its translated caption key. sel checks every entry (True), none
        ''' (False) or each by the filter's Selected flag (UseDefault). Without
        ''' IgnoreSpecialIndication an inactive filter is shown disabled.
        ''' </summary>
        Private Sub AddFilterMenuItems(ByVal miKey As String, ByVal coll As List(Of SimpleSQLFilter), Optional ByVal sel As TriState = TriState.UseDefault, Optional ByVal IgnoreSpecialIndication As Boolean = False)
            Dim root As MenuItem
            If MenuItem.KeyExists(miKey) Then
                root = MenuItem.Item(miKey)
                root.Clear()
            Else
                root = MenuItem.Add(miKey, "")
            End If
            If coll Is Nothing Then Return

            For i As Integer = 0 To coll.Count - 1
                Dim sf As SimpleSQLFilter = coll(i)
                If sf Is Nothing Then Continue For
                Dim caption As String = sf.Caption
                If String.IsNullOrEmpty(caption) AndAlso sf.CaptionKey <> "" Then caption = GetCaptionByKey(sf.CaptionKey)
                Dim mi As MenuItem = root.Add(miKey & ":" & i.ToString(Globalization.CultureInfo.InvariantCulture), "", sf.PictureKey, "")
                mi.CurrentCaption = caption
                If sf.ToolTipText <> "" Then mi.CurrentToolTipText = sf.ToolTipText
                mi("FilterData") = sf
                mi("ShowCaption") = Not sf.ShowIconOnly
                Select Case sel
                    Case TriState.True : mi.Checked = True
                    Case TriState.False : mi.Checked = False
                    Case Else : mi.Checked = sf.Selected
                End Select
                If Not IgnoreSpecialIndication AndAlso Not sf.Active Then mi.Enabled = False
            Next
        End Sub

    End Class

End Namespace
