Imports System.Xml

''' <summary>
''' The start of the client program: creates the framework's Application from the program folder
''' (it reads Portals.xml there and runs the IStartup parts of the assemblies beside it), logs into
''' the first portal of Portals.xml with the name and password the user gives and shows the main
''' window.
''' </summary>
Public Module Program

    Private Const Title As String = "BW2Browser"

    <STAThread()>
    Public Sub Main()
        System.Windows.Forms.Application.EnableVisualStyles()
        Dim startupPath As String = System.Windows.Forms.Application.StartupPath

        Dim app As OblaTec.BW2Browser.Application
        Try
            app = New OblaTec.BW2Browser.Application(startupPath)
            app.Interactive = True
        Catch ex As Exception
            MessageBox.Show(ex.Message, Title, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return
        End Try

        Dim portal As XmlNode = FirstPortal(startupPath)
        Dim portalGuid As String = portal.SelectSingleNode("Guid").InnerText
        Dim portalName As String = portal.SelectSingleNode("DisplayName").InnerText
        Do
            Using login As New LoginForm(portalName)
                If login.ShowDialog() <> DialogResult.OK Then
                    app.Close()
                    Return
                End If
                Dim result As String
                Try
                    result = app.Login(portalGuid, login.UserName, login.Password)
                Catch ex As Exception
                    result = ex.Message
                End Try
                If result = "" Then Exit Do
                MessageBox.Show(result, Title, MessageBoxButtons.OK, MessageBoxIcon.Error)
            End Using
        Loop

        System.Windows.Forms.Application.Run(ShowStartItem(app))
        app.Close()
    End Sub

    ''' <summary>
    ''' Opens the portal's start item, makes it the application's start item and shows it in its own
    ''' form, which the start item (an ExplorerBase) marks as the main window; returns that form.
    ''' </summary>
    Public Function ShowStartItem(app As OblaTec.BW2Browser.Application) As Form
        app.StartItem = app.OpenItem(app.Portal.GUID)
        app.StartItem.Show()
        Return app.StartItem.Host.GetForm()
    End Function

    ''' <summary>
    ''' The first portal entry of Portals.xml, which the framework has already read and checked.
    ''' </summary>
    Private Function FirstPortal(startupPath As String) As XmlNode
        Dim doc As New XmlDocument()
        doc.Load(IO.Path.Combine(startupPath, "Portals.xml"))
        Return doc.DocumentElement.SelectSingleNode("Portals/Portal")
    End Function
End Module
