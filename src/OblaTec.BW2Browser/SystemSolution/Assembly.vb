' Manages one stored file, usually a DLL or EXE, that belongs to a business solution, keeping a
' staged "Upload" copy apart from the published "Current" copy. OnCreate builds the file-type
' lists, converts the IsOnServer flag into a file type and locks the item by the user's rights on
' the solution. Button clicks read a file from disk into the Upload properties. Publish then
' copies those into the Current properties with a hash and saves, and RefreshFileData re-reads the
' stored location and saves. OnBeforeSave rejects items with no file location or solution GUID and
' resyncs the stream GUID.
Option Strict On
Imports System.IO
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Forms
Imports BusinessSolutionInfo = OblaTec.BW2Browser.Infos.BusinessSolutionInfo
Imports System.Globalization
Imports OblaTec.BW2Global

Namespace SystemSolution
Public Class Assembly
	Inherits BusinessItem

    Protected Overloads Overrides Sub OnCreate()
        ' A blank stream GUID is seeded from BusinessSolutionGUID; OnBeforeSave overwrites it
        ' again on every save anyway.
        If CStr(Properties("Stream_BusinessSolution_Guid").Value) = "" Then
            Properties("Stream_BusinessSolution_Guid").Value = Properties("BusinessSolutionGUID").Value
        End If

        ' Both type properties use the same seven codes. CurrentFileType receives the list
        ' returned by Clone rather than this instance.
        Dim items As New Tools.ListItems(True)
        Call items.Add(0, "CommonFile")
        Call items.Add(1, "ImportScriptDll")
        Call items.Add(2, "ClientDll")
        Call items.Add(3, "ServerDll")
        Call items.Add(4, "CustomDll")
        Call items.Add(5, "ServiceDll")
        Call items.Add(6, "InteractiveClientDll")
        items.Type = Tools.ListItems.ListItemsType.SingleSelect
        Properties("UploadFileType").ListItems = items
        Dim currentListItems As Tools.ListItems = DirectCast(items.Clone(), Tools.ListItems)
        Properties("CurrentFileType").ListItems = currentListItems

        ' Converts the boolean IsOnServer into the type codes: True gives 3 (ServerDll) and False
        ' gives 2 (ClientDll), for both Current and Upload. The property is then removed, so the
        ' conversion happens only while the item still carries it.
        If Properties.Exists("IsOnServer") Then
            If CBool(Properties("IsOnServer").Value) Then
                Properties("CurrentFileType").Value = 3
                Properties("UploadFileType").Value = 3
            Else
                Properties("CurrentFileType").Value = 2
                Properties("UploadFileType").Value = 2
            End If
            Call Properties.Remove("IsOnServer")
        End If

        ' Rights are checked only for stored items (ID not zero). If the solution is External and
        ' the user is not its owner, editing is denied without locking the item here. Otherwise a
        ' user who is not a solution developer gets the whole item locked.
        If Me.ID <> 0 Then
            Dim solutionGuid As String = CStr(Properties("Stream_BusinessSolution_Guid").Value)
            Dim canEdit As Boolean = True
			Dim portalBW2ConfigurationService As BusinessSolutionInfo = Portal.ConfigurationInfo.BusinessSolutionInfos(solutionGuid)
			If portalBW2ConfigurationService.Type = BusinessSolutionInfo.BusinessSolutionType.External AndAlso (Not portalBW2ConfigurationService.IsSolutionOwner(Portal.User.GUID)) Then
				canEdit = False
			ElseIf (Not Portal.User.IsSolutionDeveloper) Then
                [ReadOnly] = True
                canEdit = False
            End If

            ' When editing is denied, types 0 (CommonFile) and 2 (ClientDll) only lock the
            ' UploadFileType selector. Any other type, for example 3 (ServerDll), makes the whole
            ' item read-only.
            If canEdit = False Then
                If CInt(Properties("UploadFileType").Value) = 0 OrElse CInt(Properties("UploadFileType").Value) = 2 Then
                    Properties("UploadFileType").ReadOnly = True
                Else
                    [ReadOnly] = True
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Reads from the parent directly when it is a Solution. Otherwise it opens the solution by
    ''' BusinessSolutionGUID, and the Finally closes it even if reading the field throws.
    ''' </summary>
    Private Function GetSolutionProperty(field As String) As String
        If TypeOf Parent Is Solution Then
            Return CStr(Parent.Properties(field).Value)
        Else
            Dim solution As BusinessItem = OpenItem(CStr(Properties("BusinessSolutionGUID").Value), BusinessItem.OpenStyle.Normal, False)
            Try
                Return CStr(solution.Properties(field).Value)
            Finally
                solution.Close()
            End Try
        End If
    End Function

    ''' <summary>
    ''' Only Click events are handled, and the work runs inside the ExecuteAsInteractive callback.
    ''' sourcePath is captured by the lambda and filled by whichever button branch runs.
    ''' </summary>
    Protected Overloads Overrides Sub OnControlEvent(Sender As Control, Args As ControlEventArg)
        If Args.Name = "Click" Then
            Dim sourcePath As String = ""
            ExecuteAsInteractive(Of IInteractive)(Sub(interactive As IInteractive)
                                  Select Case Sender.Name
                                      Case "ButtonRefresh"
                                          ' Re-reads the file at the stored FileLocation into the
                                          ' Upload properties. An empty location does nothing. A
                                          ' location whose file is gone throws FileAccessException
                                          ' with the path as its Filename translation value.
                                          sourcePath = CStr(Properties("FileLocation").Value)

                                          If sourcePath <> "" AndAlso IO.File.Exists(sourcePath) Then
                                              Using fStream As New IO.FileStream(sourcePath, IO.FileMode.Open, IO.FileAccess.Read)
                                              ' The upper bound Length - 1 gives an array of
                                              ' exactly Length bytes. An empty file gives upper
                                              ' bound -1, which is an empty array.
                                              Dim readBytes(CType(fStream.Length - 1, Integer)) As Byte
                                              Call fStream.Read(readBytes, 0, CType(fStream.Length, Integer))
                                              Call fStream.Close()
                                              Properties("UploadFileData").Value = readBytes
                                              Properties("UploadFileCreationDate").Value = IO.File.GetLastWriteTime(sourcePath)
                                              Properties("UploadSolutionVersion").Value = GetSolutionProperty("UploadVersion")
                                              End Using
                                          ElseIf sourcePath <> "" Then
                                              Dim notFound As New FileAccessException("BW2FileNotFound")
                                              notFound.TranslationItem("Filename") = sourcePath
                                              Throw notFound
                                          End If
                                      Case "ButtonUpload"
                                          If Args.Name = "Click" Then
                                              Dim openDialog As New OpenFileDialog
                                              Dim directory As String
                                              With openDialog
                                                  .AddExtension = True
                                                  .CheckFileExists = True
                                                  .CheckPathExists = True
                                                  .DefaultExt = ".dll"
                                                  .DereferenceLinks = True
                                                  .Filter = "Application extensions (*.dll,*.exe)|*.dll;*.exe|All files (*.*)|*.*"
                                                  .FilterIndex = 0
                                                  ' Starts in the last folder a file was picked from,
                                                  ' falling back to the application's startup folder.
                                                  directory = UserSettings.GetString("BrowseDirectory")
                                                  If directory = "" Then directory = Application.StartupPath
                                                  .InitialDirectory = directory
                                                  .Multiselect = False
                                                  .ValidateNames = True
                                              End With
                                              Dim rResult As DialogResult = openDialog.ShowDialog()
                                              If rResult = Windows.Forms.DialogResult.OK Then

                                                  Dim fileInfo = New System.IO.FileInfo(openDialog.FileName)
                                                  Dim appInfo = New System.IO.DirectoryInfo(Application.StartupPath)
                                                  ' The picked file must lie inside the startup
                                                  ' folder. Trimming and then re-appending one
                                                  ' separator makes the prefix match whole folder
                                                  ' names only, so with startup C:\App a file under
                                                  ' C:\AppData is refused.
                                                  If fileInfo.FullName.StartsWith(appInfo.FullName.TrimEnd(Path.DirectorySeparatorChar) & Path.DirectorySeparatorChar) = False Then
                                                      Throw New BW2Exception("File must be below the Startup Path")
                                                  Else
                                                      ' Keeps the path relative to the startup folder,
                                                      ' including its leading separator. For example,
                                                      ' C:\App with C:\App\bin\Tools.dll gives
                                                      ' "\bin\Tools.dll".
                                                      Dim serverFilename = fileInfo.FullName.Substring(appInfo.FullName.Length)

                                                      sourcePath = openDialog.FileName
                                                      If sourcePath <> "" AndAlso IO.File.Exists(sourcePath) Then
                                                          ' Remembers this file's folder as the next dialog's
                                                          ' starting folder.
                                                          UserSettings.SetValue("BrowseDirectory", fileInfo.DirectoryName)
                                                          Using fStream As New IO.FileStream(sourcePath, IO.FileMode.Open, IO.FileAccess.Read)
                                                          Dim readBytes(CType(fStream.Length - 1, Integer)) As Byte
                                                          Call fStream.Read(readBytes, 0, CType(fStream.Length, Integer))
                                                          Call fStream.Close()
                                                          Properties("FileLocation").Value = sourcePath

                                                          ' Description is filled only when empty: the file
                                                          ' name without extension plus a suffix chosen by
                                                          ' extension. For example, Tools.dll gives "Tools
                                                          ' Library", Setup.exe gives "Setup Application",
                                                          ' logo.png gives "logo Image", and other extensions
                                                          ' get no suffix. The directory variable is reused to
                                                          ' hold the text.
                                                          If Properties("Description").DisplayValue = "" Then
                                                              Dim extensionLength = fileInfo.Extension.Length
                                                              Select Case (fileInfo.Extension.ToLower(CultureInfo.InvariantCulture))
                                                                  Case ".dll"
                                                                      directory = fileInfo.Name.Substring(0, fileInfo.Name.Length - extensionLength) + " Library"
                                                                  Case ".exe"
                                                                      directory = fileInfo.Name.Substring(0, fileInfo.Name.Length - extensionLength) + " Application"
                                                                  Case ".gif", ".jpg", ".png", ".bmp", ".ico"
                                                                      directory = fileInfo.Name.Substring(0, fileInfo.Name.Length - extensionLength) + " Image"
                                                                  Case Else
                                                                      directory = fileInfo.Name.Substring(0, fileInfo.Name.Length - extensionLength)
                                                              End Select

                                                              Properties("Description").Value = directory
                                                          End If

                                                          ' Name, when empty, becomes the file name without
                                                          ' its extension, for example "Tools" from Tools.dll.
                                                          If Properties("Name").DisplayValue = "" Then
                                                              Dim extensionLength = fileInfo.Extension.Length
                                                              Properties("Name").Value = fileInfo.Name.Substring(0, fileInfo.Name.Length - extensionLength)
                                                          End If

                                                          ' Only the Upload properties change here. The
                                                          ' Current ones stay untouched until Publish copies
                                                          ' them over.
                                                          Properties("Server_Filename").Value = serverFilename
                                                          Properties("UploadFileData").Value = readBytes
                                                          Properties("UploadFileCreationDate").Value = fileInfo.LastWriteTime
                                                          Properties("UploadSolutionVersion").Value = GetSolutionProperty("UploadVersion")
                                                          End Using
                                                      End If
                                                      ' A file location now exists, so Refresh is usable
                                                      ' even on an unsaved item whose button OnLayout
                                                      ' disabled.
                                                      Host("ButtonRefresh").Enabled = True
                                                  End If
                                              End If
                                          End If
                                  End Select
                              End Sub, Nothing)
        End If
    End Sub

    ''' <summary>
    ''' An empty FileLocation or BusinessSolutionGUID aborts the save by throwing, not by setting
    ''' cancel. A valid save always copies BusinessSolutionGUID into Stream_BusinessSolution_Guid.
    ''' </summary>
    Protected Overloads Overrides Sub OnBeforeSave(ByRef cancel As Boolean)
        If Properties("FileLocation").DisplayValue = "" Then
            Throw New Exception("Operation cancelled")
        ElseIf CStr(Properties("BusinessSolutionGUID").Value) = "" Then
            Throw New Exception("SolutionGuidEmpty")
        Else
            Properties("Stream_BusinessSolution_Guid").Value = Properties("BusinessSolutionGUID").Value
        End If
    End Sub
    Protected Overrides Sub OnLayout()
        MyBase.OnLayout()
        ' A new item (ID 0) has no file location yet, so Refresh starts disabled until a file is
        ' uploaded.
        If Me.ID = 0 Then Me.Host("ButtonRefresh").Enabled = False
    End Sub



    <CallableAction(CallableActionMode.None)>
    Public Sub Publish()
        ' Promotes every staged Upload value to its Current counterpart. The hash is computed from
        ' the upload bytes just copied, so CurrentSolutionHashCode matches CurrentFileData. The
        ' item is then saved.
        Properties("CurrentFileType").Value = Properties("UploadFileType").Value
        Properties("CurrentFileData").Value = Properties("UploadFileData").Value
        Properties("CurrentFileCreationDate").Value = Properties("UploadFileCreationDate").Value
        Properties("CurrentSolutionVersion").Value = Properties("UploadSolutionVersion").Value
        Dim solutionHashCode As Byte() = FileManager.GetFileHash(CType(Properties("UploadFileData").Value, Byte()))
        Properties("CurrentSolutionHashCode").Value = solutionHashCode
        Save()
    End Sub

    <CallableAction(CallableActionMode.None)>
    Public Sub RefreshFileData()
        ' Same result as the Refresh button, but it reads through FileManager using the displayed
        ' FileLocation, does no existence check of its own and saves at the end.
        Properties("UploadFileData").Value = FileManager.GetFileBytes(Properties("FileLocation").DisplayValue)
        Properties("UploadFileCreationDate").Value = File.GetLastWriteTime(Properties("FileLocation").DisplayValue)
        Properties("UploadSolutionVersion").Value = GetSolutionProperty("UploadVersion")
        Save()
    End Sub

    Public Shared Sub OnAddActionsMenu(SharedActions As SharedActions, ItemID As Long, boi As Infos.BusinessObjectInfo)
        ' The Publish action is added only when the BW2DeveloperActions menu exists. Its key
        ' "Publish" is what OnActionInvoke matches to run Publish.
        Dim developerMenu As Tools.MenuItem = SharedActions.MenuItem.FindMenuItem("BW2DeveloperActions")
        If developerMenu IsNot Nothing Then
            Call SharedActions.AddSeparatorToMenu(developerMenu)
            Call SharedActions.AddActionToMenu(developerMenu, "Publish", "Publish", "code_webservice", "", Nothing, Infos.ActionInfo.ActionShowInToolbar.No, Infos.ActionInfo.ControlActionAvailability.All)
        End If
    End Sub

    Protected Overloads Overrides Sub OnActionInvoke(ActionMenuItem As BusinessObjects.SharedActions.ActionMenuItem)
        MyBase.OnActionInvoke(ActionMenuItem)
        ' The base handler runs first for every action; only the "Publish" key also triggers
        ' Publish here.
        If ActionMenuItem.Key = "Publish" Then
            Publish()
        End If
    End Sub

End Class
End Namespace
