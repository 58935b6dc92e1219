Imports System.Threading

Namespace Service

    Partial Public Class BW2ServiceBase

        ''' <summary>
        ''' The service's main thread: creates the non-interactive application, logs in to the
        ''' configured portal, builds the plug-ins (OnCreateServicePlugIns), starts one thread per
        ''' plug-in (PlugInStartMethod restarts a plug-in until the service stops) and waits for
        ''' them. A failure at login or while building stops the service's plug-ins and is traced
        ''' as critical.
        ''' </summary>
        Private Sub RunPlugins()
            Try
                If m_CYRIVO Is Nothing Then
                    m_CYRIVO = New Application(m_StartupPath, m_StartupDllPath)
                    Dim loginError As String = m_CYRIVO.Login(LoginPortalGuid, LoginPortalUser, LoginPortalPassword)
                    If Not String.IsNullOrEmpty(loginError) Then
                        tsPortalService.TraceEvent(TraceEventType.Critical, 1001, "Login to portal {0} as {1} failed: {2}", LoginPortalGuid, LoginPortalUser, loginError)
                        m_Stop = True
                        Return
                    End If
                End If

                CreateServicePlugIns()
                m_PlugIns = m_servicePlugIns.ToArray()
                Dim threads(m_PlugIns.Length - 1) As Thread
                For i As Integer = 0 To m_PlugIns.Length - 1
                    m_PlugIns(i).Init(Me)
                    threads(i) = New Thread(AddressOf PlugInStartMethod)
                    threads(i).Name = m_PlugIns(i).Name
                    threads(i).IsBackground = True
                Next
                ' The threads are stored before any starts, because each finds its plug-in by its
                ' position in m_pluginThreads.
                m_pluginThreads = threads
                For Each th As Thread In threads
                    th.Start()
                Next
                For Each th As Thread In threads
                    th.Join()
                Next
            Catch ex As Exception
                m_Stop = True
                tsPortalService.TraceEvent(TraceEventType.Critical, 1002, "Prime service main thread failed: {0} {1}", ex.Message, ex.StackTrace)
            End Try
        End Sub

    End Class

End Namespace
