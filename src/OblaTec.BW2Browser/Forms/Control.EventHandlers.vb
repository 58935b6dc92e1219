Namespace Forms
    Partial Public Class Control

        ''' <summary>
        ''' Names of control events: a grid loads its data ("RefreshingData", its argument is a
        ''' TreeGrid.RefreshingData) and its selected row changed ("SelectionChanged").
        ''' </summary>
        Public Const DataRefreshingEventName As String = "RefreshingData"
        Public Const SelectedRowChangedEventName As String = "SelectionChanged"

        ''' <summary>
        ''' A translation was changed in the portal: each control updates what it shows of it.
        ''' A failing control only traces, so the other controls still get the change.
        ''' </summary>
        Private Sub m_Portal_TranslationChanged(ByVal ID As Long, ByVal Key As String) Handles m_Portal.TranslationChanged
            Try
                Me.OnPortalTranslationChanged(ID, Key)
            Catch ex As Exception
                Me.m_Portal.Trace.BW2Trace(ex, Me)
            End Try
        End Sub

        ''' <summary>
        ''' Controls that show translated texts override this; the plain control shows none.
        ''' </summary>
        Protected Overridable Sub OnPortalTranslationChanged(ByVal ID As Long, ByVal Key As String)
        End Sub

        ''' <summary>
        ''' A closed balloon disposes itself, so the shared field lets go of it and the next help
        ''' request creates a new one.
        ''' </summary>
        Private Shared Sub m_BalloonForm_Closed(ByVal sender As Object, ByVal e As EventArgs) Handles m_BalloonForm.Closed
            If m_BalloonForm Is sender Then m_BalloonForm = Nothing
        End Sub

        ''' <summary>
        ''' A closed balloon box disposes itself, so the shared field lets go of it and the next
        ''' ShowBalloon creates a new one.
        ''' </summary>
        Private Shared Sub m_BalloonBox_Closed(ByVal sender As Object, ByVal e As EventArgs) Handles m_BalloonBox.Closed
            If m_BalloonBox Is sender Then m_BalloonBox = Nothing
        End Sub

    End Class
End Namespace
