Imports OblaTec.BW2Browser.Controls
Imports OblaTec.BW2Browser.Infos

Namespace BusinessObjects

    Partial Public Class SharedActions

        ''' <summary>
        ''' The shared actions of one menu. source is the control or item the menu was opened on.
        ''' When it is a TreeGrid with more than one selected row, the actions work on the whole
        ''' selection (IsMultiselect); otherwise on the single item ID of business object boi.
        ''' </summary>
        Public Sub New(ByVal RootMenu As Tools.MenuItem, ByVal source As Object, ByVal ID As Long, ByVal boi As BusinessObjectInfo)
            m_RootMenu = RootMenu
            m_source = source
            m_id = ID
            m_boi = boi
            m_ids = New Long() {ID}
            m_boids = New Long() {If(boi Is Nothing, 0L, boi.ID)}
            Dim grid As TreeGrid = TryCast(source, TreeGrid)
            If grid IsNot Nothing Then
                Try
                    Dim boids() As Long = Nothing
                    Dim ids() As Long = grid.GetSelectedIDs(boids)
                    If ids IsNot Nothing AndAlso ids.Length > 1 Then
                        m_multiselect = True
                        m_ids = ids
                        If boids Is Nothing OrElse boids.Length <> ids.Length Then
                            ReDim boids(ids.Length - 1)
                            For i As Integer = 0 To ids.Length - 1
                                boids(i) = If(boi Is Nothing, 0L, boi.ID)
                            Next
                        End If
                        m_boids = boids
                    End If
                Catch
                    ' A grid that cannot report its selection is treated as a single selection.
                End Try
            End If
        End Sub

    End Class

End Namespace
