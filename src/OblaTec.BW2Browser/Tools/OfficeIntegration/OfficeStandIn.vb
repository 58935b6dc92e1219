Namespace Tools.OfficeIntegration

    ''' <summary>
    ''' Where no Office is installed (under Mono), CreateObject("Excel.Application") and
    ''' CreateObject("Word.Application") are served by the stand-in assembly Office.StandIn, whose
    ''' classes carry those ProgIds. CreateObject only finds classes of loaded assemblies, so the
    ''' stand-in is loaded before Office is started. Where Office is registered, COM wins and the
    ''' loaded stand-in is not used.
    ''' </summary>
    Friend NotInheritable Class OfficeStandIn
        Private Shared s_Tried As Boolean

        Private Sub New()
        End Sub

        Friend Shared Sub EnsureLoaded()
            If s_Tried Then Return
            s_Tried = True
            Try
                System.Reflection.Assembly.Load("Office.StandIn")
            Catch ex As Exception
                ' Without the stand-in only a real Office can serve the request.
            End Try
        End Sub
    End Class

End Namespace
