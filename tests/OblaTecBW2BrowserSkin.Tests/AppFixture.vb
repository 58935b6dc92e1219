Imports System.IO

''' <summary>
''' One client application per test run, started from a temporary folder holding a portals.xml
''' and a copy of the skin assembly,
''' so that the skin finds Application.CurrentInstance and its style colours.
''' </summary>
Public Class AppFixture
    Private Shared ReadOnly m_Lock As New Object
    Private Shared m_App As OblaTec.BW2Browser.Application

    Public Shared Function App() As OblaTec.BW2Browser.Application
        SyncLock m_Lock
            If m_App Is Nothing Then
                Dim root As String = Path.Combine(Path.GetTempPath(), "bw2skin-" & Guid.NewGuid().ToString("N"))
                Dim startup As String = Path.Combine(root, "app")
                Directory.CreateDirectory(startup)
                Dim xml As String = "<Configuration><Portals><Portal><Guid>{00000000-0000-0000-0000-000000000001}</Guid>" &
                    "<DisplayName>Test</DisplayName><ConnectionURL>http://127.0.0.1/</ConnectionURL></Portal></Portals></Configuration>"
                ' The application joins its paths with backslashes; both spellings are written.
                File.WriteAllText(Path.Combine(startup, "portals.xml"), xml)
                File.WriteAllText(startup & "\portals.xml", xml)
                ' The skin assembly lies in the DLL folder, where BusinessItems finds its classes
                ' as it does in the client's program folder.
                Dim skinDll As String = GetType(BW2DefaultSkin).Assembly.Location
                File.Copy(skinDll, Path.Combine(startup, Path.GetFileName(skinDll)))
                m_App = New OblaTec.BW2Browser.Application(startup, startup)
            End If
            Return m_App
        End SyncLock
    End Function
End Class
