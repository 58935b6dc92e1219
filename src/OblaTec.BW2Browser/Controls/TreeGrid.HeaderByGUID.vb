Imports OblaTec.BW2Browser.Controls.Grid
Imports OblaTec.BW2Browser.Infos

Namespace Controls
    Partial Public Class TreeGrid

        ''' <summary>
        ''' The header of the collection with this GUID; Nothing when the collection has none (or
        ''' is Nothing).
        ''' </summary>
        Friend Function GetHeaderByGUID(ByVal Headers As TGHeaders, ByVal GUID As String) As TGHeaders.TGHeader
            If Headers Is Nothing Then Return Nothing
            For i As Integer = 0 To Headers.Count - 1
                Dim h As TGHeaders.TGHeader = Headers(i)
                If h IsNot Nothing AndAlso String.Equals(CType(h, IInternalUpdatableGridColumnInfo).Guid, GUID, StringComparison.InvariantCultureIgnoreCase) Then Return h
            Next
            Return Nothing
        End Function

    End Class
End Namespace
