Namespace Forms
    Partial Public Class Control

        ''' <summary>
        ''' The caption of a translation key as the control's business item translates it; without
        ''' one, as the application's start item does; the key itself when neither is there.
        ''' </summary>
        Public Function GetCaptionByKey(ByVal Key As String) As String
            If Container IsNot Nothing AndAlso Container.BusinessItem IsNot Nothing Then
                Return Container.BusinessItem.GetCaptionByKey(Key)
            End If
            If m_Portal IsNot Nothing AndAlso m_Portal.Application IsNot Nothing AndAlso m_Portal.Application.StartItem IsNot Nothing Then
                Return m_Portal.Application.StartItem.GetCaptionByKey(Key)
            End If
            Return Key
        End Function

        ''' <summary>
        ''' Writes an exception the control caught to the portal's trace.
        ''' </summary>
        ''' <summary>
        ''' Writes an exception that does not stop the control to the trace as a warning.
        ''' </summary>
        Protected Friend Sub TraceWarning(ByVal ex As Exception)
            If m_Portal IsNot Nothing Then
                m_Portal.Trace.Log(ex, Me)
            Else
                System.Diagnostics.Trace.TraceWarning(ex.ToString())
            End If
        End Sub

        ''' <summary>
        ''' The menus of the item the control belongs to (Nothing outside an item).
        ''' </summary>
        Protected Friend Function GetMenus() As Tools.Menus
            Return Container?.ControlDataProvider?.Menus
        End Function

        ''' <summary>
        ''' The icon Name from the portal's image cache (Nothing without a portal).
        ''' </summary>
        Protected Friend Function GetIcon(ByVal Name As String) As System.Drawing.Icon
            If m_Portal Is Nothing Then Return Nothing
            Return m_Portal.Images.GetIcon(Name)
        End Function

        Protected Sub TraceError(ByVal ex As Exception)
            If m_Portal IsNot Nothing Then
                m_Portal.Trace.BW2Trace(ex, Me)
            Else
                System.Diagnostics.Trace.TraceError(ex.ToString())
            End If
        End Sub

        ''' <summary>
        ''' True when the current user develops solutions (a member of the solution developers'
        ''' role); such users see technical details in messages.
        ''' </summary>
        Protected Friend Function IsUserSolutionDeveloper() As Boolean
            Return m_Portal IsNot Nothing AndAlso m_Portal.User IsNot Nothing AndAlso m_Portal.User.IsSolutionDeveloper
        End Function

        ''' <summary>
        ''' A text (SQL, a caption) on one line: line breaks and tabs become spaces and the ends
        ''' are trimmed; Nothing gives "".
        ''' </summary>
        Public Shared Function TrimString(ByVal text As String) As String
            If text Is Nothing Then Return ""
            text = text.Replace(vbCr, " ").Replace(vbLf, " ").Replace(vbTab, " ")
            Return text.Trim()
        End Function

    End Class
End Namespace
