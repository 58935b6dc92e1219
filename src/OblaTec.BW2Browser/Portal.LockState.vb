Imports OblaTec.BW2Browser.BusinessObjects

Partial Public Class Portal

    ''' <summary>
    ''' Another session locked the item: its open instances here that do not hold the reservation
    ''' themselves are shown as locked (and read-only where hosted).
    ''' </summary>
    Private Sub UpdateItemLockstate(ByVal ItemID As Long)
        For Each bi As BusinessItem In Application.BusinessItems().OpenBusinessItems(ItemID)
            ' A failure on one instance must not keep the others from being updated.
            Try
                If bi.IsClosed = False AndAlso bi.m_Reserved = False Then
                    bi.m_Locked = True
                    bi.UpdateLockState()
                    If bi.Host IsNot Nothing Then bi.CheckReadOnly()
                End If
            Catch ex As Exception
            End Try
        Next
    End Sub

End Class
