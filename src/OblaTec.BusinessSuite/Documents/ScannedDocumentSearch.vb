' Adds scanning, scan-folder import and release actions to a document search view, and shows a
' preview of the selected result. Selecting a grid row opens that item read-only into
' CurrentDocument, and the property's setter pushes the file into the viewer control. Saving
' edited pages in the viewer merges them into one multipage TIFF and replaces the document's
' content. Scans and imported files both go through CreateDocumentAddFile, and its callers delete
' the source file only when it returns True. OnLayout must run before any row is selected, because
' it wires up the viewer control that ShowDetail and SaveNewImage use.
Imports OblaTec.BW2Browser
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Infos
Imports OblaTec.BW2Browser.Tools
Imports OblaTec.BW2Browser.Forms
Imports OblaTec.BW2Browser.Controls
Imports OblaTec.BW2Global
Imports Nortavex.DocumentServer
Imports Nortavex.Business.Constants
Imports Nortavex.Business
Imports Nortavex.Business.Constants.DocumentManagement.Objects
Imports Nortavex.ObjectModel
Imports System.IO
Imports Nortavex.Controls

Namespace Documents
    Public Class ScannedDocumentSearch
        Inherits DocumentQuickSearchBase

        ''' <summary>
        ''' Business object GUIDs used below. New scans and imports are created as the first type,
        ''' and released items are converted from the first type to the second.
        ''' </summary>
        Private Const BO_GUID_SCANNED_DOCUMENT As String = "e0dc9b8e-5983-42b7-ab5d-8fa802c549b7"
        Private Const BO_GUID_DOCUMENT As String = "d7cd96a8-bd8c-484f-a0ea-35bd005f9ab8"
        Private Const RUNTIME_DEFAULTSCANNERID As String = "Runtime_DefaultScannerId"
        Private Const RUNTIME_DEFAULTSCANNERNAME As String = "Runtime_DefaultScannerName"
        Private Const RUNTIME_SCANNERSETTINGS As String = "Runtime_ScannerSettings"

        ''' <summary>
        ''' Each key serves as a menu key, a caption key and a case in OnMenuItemClickInternal. The
        ''' same keys are also passed as text and caption to MsgBox when an action fails.
        ''' </summary>
        Private Const FAILED_CHECKLOG As String = "Failed_CheckLog"
        Private Const MENU_SCANDOCUMENT As String = "Menu_ScanDocument"
        Private Const MENU_IMPORTSCANFOLDER As String = "Menu_ImportScanFolder"
        Private Const MENU_RELEASEITEMS As String = "Menu_ReleaseItems"

        ''' <summary>
        ''' Assigning this property renders the preview at once through ShowDetail, so only a
        ''' non-null document may be assigned. The setter does not close the previous document, so
        ''' callers close it first, as OnControlEvent does.
        ''' </summary>
        Public Property CurrentDocument As FileDocument
            Get
                Return _currentDocument
            End Get
            Set(ByVal value As FileDocument)
                _currentDocument = value
                ShowDetail(_currentDocument)
            End Set
        End Property
        Private _currentDocument As FileDocument
        ''' <summary>
        ''' Set in OnLayout by looking up the control by name, and stays Nothing until then.
        ''' </summary>
        Private _previewWindowsControl As ScanDocumentViewerControl = Nothing


        ''' <summary>
        ''' Builds the toolbar first, then subscribes to the viewer's SaveImage event. OnDispose
        ''' undoes that subscription.
        ''' </summary>
        Protected Overrides Sub OnLayout()
            MyBase.OnLayout()
            AddToolbarItems()
            _previewWindowsControl = Host.Control("ScanDocumentViewerControl")
            AddHandler _previewWindowsControl.SaveImage, AddressOf SaveNewImage

            Host.SetSplitterMinHeight(300)
        End Sub

        Protected Overrides Sub OnDispose()
            MyBase.OnDispose()
            ' Releases the item that was opened read-only on the last row selection.
            If CurrentDocument IsNot Nothing Then
                CurrentDocument.Close()
            End If

            ' remove event handler to avoid access to Nothing Host
            If _previewWindowsControl IsNot Nothing Then
                RemoveHandler _previewWindowsControl.SaveImage, AddressOf SaveNewImage
                _previewWindowsControl.Dispose()
            End If
        End Sub

        ''' <summary>
        ''' Adds the three actions only when the host has a TreeGrid named TreeGridSearchResult and
        ''' the user may add scanned documents. Returns the toolbar cell index of the last button
        ''' added, which is the third AddCell result, or -1 when nothing was added.
        ''' </summary>
        Friend Function AddToolbarItems() As Integer

            Dim buttonIndex As Integer = -1
            Dim menuItem As MenuItem

            If Host IsNot Nothing Then
                Dim grid As Control = Host.Control("TreeGridSearchResult")
                If grid IsNot Nothing AndAlso TypeOf grid Is TreeGrid Then
                    ' The permission check uses this type's security group, and its picture key is
                    ' reused as the scan button's icon.
                    Dim boi As BusinessObjectInfo = Portal.ConfigurationInfo.BusinessObjectInfos.Item(BO_GUID_SCANNED_DOCUMENT)
                    If Portal.User.HasPermission(boi.SecurityGroupGUID, Nortavex.ObjectModel.ItemPermission.Add) Then
                        Dim IdGrid As TreeGrid = DirectCast(grid, TreeGrid)

                        ' Add "Scan Document" menu item
                        buttonIndex = IdGrid.ToolBar.AddCell(False)
                        menuItem = GetAddToolbarItem(MENU_SCANDOCUMENT, MENU_SCANDOCUMENT, boi.PictureKey)
                        IdGrid.ToolBar.Add(menuItem, False, buttonIndex)

                        ' Add "Import Scan Folder" menu item
                        buttonIndex = IdGrid.ToolBar.AddCell(False)
                        menuItem = GetAddToolbarItem(MENU_IMPORTSCANFOLDER, MENU_IMPORTSCANFOLDER, "import")
                        IdGrid.ToolBar.Add(menuItem, False, buttonIndex)

                        ' Add "Release items" menu item
                        buttonIndex = IdGrid.ToolBar.AddCell(False)
                        menuItem = GetAddToolbarItem(MENU_RELEASEITEMS, MENU_RELEASEITEMS, "checked")
                        IdGrid.ToolBar.Add(menuItem, False, buttonIndex)
                    End If
                End If
            End If

            Return buttonIndex
        End Function

        ''' <summary>
        ''' Reuses an existing menu item with the same key, so repeated layouts create no
        ''' duplicates. The item is enabled only while the host's business item is not read-only.
        ''' </summary>
        Private Function GetAddToolbarItem(ByVal key As String, ByVal captionKey As String, ByVal pictureKey As String) As MenuItem
            Dim menuItem As MenuItem
            If Menus.KeyExists(key) Then
                menuItem = Menus.Item(key)
            Else
                menuItem = Menus.Add(key, captionKey, pictureKey, "")
            End If
            menuItem.Enabled = Not Host.BusinessItem.ReadOnly
            Return menuItem
        End Function

        ''' <summary>
        ''' Loads the file from GetDocumentCopy into the viewer only when its extension is .pdf or
        ''' .tif, compared case-insensitively, so Scan.TIF gives .tif and is shown. Any other
        ''' extension shows the placeholder control instead.
        ''' </summary>
        Protected Sub ShowDetail(ByRef document As FileDocument)
            Dim currentPreviewFile As String = document.GetDocumentCopy()
            Dim myFileInfo As New FileInfo(currentPreviewFile)
            Dim ext As String = myFileInfo.Extension.ToLower(Globalization.CultureInfo.InvariantCulture)
            If ext = ".pdf" OrElse ext = ".tif" Then
                _previewWindowsControl.LoadContent(currentPreviewFile)
            Else
                _previewWindowsControl.LoadDummyControl()
            End If

            ' workaround for redraw issue
            Dim size As Size = _previewWindowsControl.Size
            ' Widening by one pixel and then restoring the width leaves the final size unchanged
            ' while forcing a new layout.
            _previewWindowsControl.Size = New Size(size.Width + 1, size.Height)
            _previewWindowsControl.Size = size
        End Sub

        ''' <summary>
        ''' Dispatches the toolbar actions by key after the base handling has run.
        ''' </summary>
        Protected Overrides Sub OnMenuItemClickInternal(ByVal sender As MenuItem, ByVal Button As System.Windows.Forms.MouseButtons)
            MyBase.OnMenuItemClickInternal(sender, Button)
            Select Case sender.Key
                Case MENU_SCANDOCUMENT
                    ScanDocument()
                Case MENU_IMPORTSCANFOLDER
                    ImportScanFolder()
                Case MENU_RELEASEITEMS
                    Application.Hourglass()

                    Try
                        Dim control As Control = Host.Control("TreeGridSearchResult")
                        If control IsNot Nothing AndAlso TypeOf control Is TreeGrid Then
                            Dim grid As TreeGrid = CType(control, TreeGrid)
                            ' Converts every selected grid row from the scanned-document type to
                            ' the document type in a single call. Any failure is logged and
                            ' reported, and Finally always clears the hourglass.
                            BusinessItem.ConvertTo(Portal, grid.GetSelectedIDs, Portal.ConfigurationInfo.BusinessObjectInfos(BO_GUID_SCANNED_DOCUMENT), Portal.ConfigurationInfo.BusinessObjectInfos(BO_GUID_DOCUMENT))
                        End If

                    Catch ex As Exception
                        Portal.Trace.Log(ex)
                        MsgBox(FAILED_CHECKLOG, MENU_RELEASEITEMS)
                    Finally
                        Application.EndHourglass()
                    End Try
            End Select
        End Sub

        ''' <summary>
        ''' Scans into a timestamped temp file, stores the file as a new scanned document, and
        ''' deletes the temp file once the save succeeds. Exit Sub inside the Try still runs
        ''' Finally, so the hourglass is cleared on every path.
        ''' </summary>
        Protected Sub ScanDocument()
            Application.Hourglass()

            Try
                Dim fileName As String = String.Empty
                Dim fileType As String = Portal.RegistryEntry("2181f37e-c8ae-49f7-bc1e-748b8e81aba5").ToString

                ' When the registry entry holds no format, the user is prompted until they enter
                ' exactly tif or pdf, so TIF or .pdf are rejected with a message. A Nothing result
                ' from the prompt leaves the method.
                If fileType.Equals("") = True Then
                    Do Until fileType.Equals("tif") Or _
                    fileType.Equals("pdf")
                        fileType = Application.InputTextBox(Me, "ScanFormatSelection", _
                        "Prime", _
                        "msgbox2", _
                        "")

                        If IsNothing(fileType) Then
                            Exit Sub
                        End If

                        If fileType.Equals("tif") Or _
                        fileType.Equals("pdf") Then
                        Else
                            MsgBox(Portal.Translation.GetFieldCurrentCaption("ScanFormatSelectionError"), "Prime")
                        End If
                    Loop
                End If

                ' The name is Scan_ plus the local time down to milliseconds in
                ' yyyyMMdd_HHmmss_fff form, followed by the chosen extension.
                fileName = IO.Path.Combine(IO.Path.GetTempPath(), "Scan_" & DateTime.Now.ToString("yyyyMMdd_HHmmss_fff", Globalization.CultureInfo.InvariantCulture) & "." & fileType)
                ' The shared overload checks permission and license, picks a scanner if none is
                ' stored, and scans into this path. It returns the same path even when no scan
                ' took place, and CreateDocumentAddFile then returns False because the file does
                ' not exist.
                fileName = ScanDocument(Me, fileName, fileType)

                ' This value supplies only the stored document's name and type. The content still
                ' comes from fileName.
                Dim myName As String = "Scan_" & DateTime.Now.ToString("yyyyMMdd_HHmmss_fff", Globalization.CultureInfo.InvariantCulture) & "." & fileType

                ' A failed save leaves the temp file in place.
                If CreateDocumentAddFile(fileName, myName) Then
                    If IO.File.Exists(fileName) Then
                        IO.File.Delete(fileName)
                    End If
                End If

                ' Persists a default scanner that the shared overload may have chosen during this
                ' call.
                Portal.User.SavePlattformSettings()

            Catch ex As Exception
                Portal.Trace.Log(ex, Me)
                MsgBox(FAILED_CHECKLOG, MENU_SCANDOCUMENT)
            Finally
                Application.EndHourglass()
            End Try
        End Sub

        ''' <summary>
        ''' Scan entry point for other business items. Instead of prompting, it defaults the format
        ''' to tif. Returns the scanned file's path, or an empty string when the security check, the
        ''' license lease or the scan fails. Security and license failures show their own messages,
        ''' and anything else is logged. No document is created here, so the caller handles the
        ''' returned file.
        ''' </summary>
        Public Shared Function ScanDocument(ByVal Item As BusinessItem) As String
            Dim fileType As String = Item.Portal.RegistryEntry("2181f37e-c8ae-49f7-bc1e-748b8e81aba5").ToString
            If fileType.Equals("") = True Then
                fileType = "tif"
            End If
            Dim fileName As String = IO.Path.Combine(IO.Path.GetTempPath(), "Scan_" & DateTime.Now.ToString("yyyyMMdd_HHmmss_fff", Globalization.CultureInfo.InvariantCulture) & "." & fileType)

            Item.Application.Hourglass()

            Try
                fileName = ScanDocument(Item, fileName, fileType)
                Item.Portal.User.SavePlattformSettings()
            Catch ex1 As BW2SecurityException
                Item.MsgBox(ex1.Message, "Error")
                fileName = String.Empty
            Catch ex2 As LicenseException
                Dim msg As String = String.Format(Item.GetCaptionByKey("ModuleLicenseLeaseFailed"), ex2.GetModuleName(Item.Portal))
                Item.MsgBox(msg, "Error")
                fileName = String.Empty
            Catch ex As Exception
                Item.Portal.Trace.Log(ex, Item)
                Item.MsgBox(FAILED_CHECKLOG, MENU_SCANDOCUMENT)
                fileName = String.Empty
            Finally
                Item.Application.EndHourglass()
            End Try

            Return fileName
        End Function

        ''' <summary>
        ''' The HasPermissionStatic result is not used, so this check takes effect only if the call
        ''' throws. The license lease runs before the scanner is touched. The wrapper overload above
        ''' handles BW2SecurityException and LicenseException raised along this path.
        ''' </summary>
        Public Shared Function ScanDocument(ByVal Item As BusinessItem, ByVal fileName As String, Optional ByVal fileType As String = "") As String
            Dim SecurityGroupGUID As String = Item.Portal.ConfigurationInfo.BusinessObjectInfos.Item(Constants.DocumentManagement.Objects.Document.Guid).SecurityGroupGUID
            Item.Portal.User.HasPermissionStatic(SecurityGroupGUID, Nortavex.ObjectModel.ItemPermission.Add)
            ClientLicenseChecker.Instance.LeaseObject(Constants.DocumentManagement.Objects.Document.Id)

            Dim scanner As String = Item.Portal.User.GetPlattformSetting(UserScannerMapping.USER_SETTINGS_DEFAULTSCANNERID)
            Dim scannerName As String = String.Empty

            ' check, if scanner is set
            If String.IsNullOrEmpty(scanner) = True Then
                WiaHelper.SelectScanner(scanner, scannerName)
                Item.Portal.User.SetPlattformSetting(UserScannerMapping.USER_SETTINGS_DEFAULTSCANNERID, scanner)
                Item.Portal.User.SetPlattformSetting(UserScannerMapping.USER_SETTINGS_DEFAULTSCANNERNAME, scannerName)
            End If

            ' If the selection still yields an empty ID, no scan happens and fileName is returned
            ' unchanged.
            If String.IsNullOrEmpty(scanner) = False Then
                WiaHelper.Scan(Item, scanner, fileName, fileType)
            End If

            Return fileName
        End Function

        ''' <summary>
        ''' Imports every file directly in the configured folder as a scanned document; GetFiles
        ''' does not descend into subfolders. A file is deleted only after it saves, so a rerun
        ''' retries only the files that were not saved. An exception on one file stops the remaining
        ''' files.
        ''' </summary>
        Protected Sub ImportScanFolder()
            Application.Hourglass()
            Application.StatusProgressVisible = True

            Try
                Dim scanFolder As String = Portal.RegistryEntry("ce690f3b-433a-4395-b32c-fd505ba1523c")
                ' A missing or nonexistent folder is logged and reported. Finally still hides the
                ' progress bar and hourglass.
                If scanFolder = String.Empty Then
                    Portal.Trace.Log("Please specify the directory where the scanned files are located.", Me)
                    MsgBox(FAILED_CHECKLOG, MENU_IMPORTSCANFOLDER)
                    Exit Sub
                End If

                If Directory.Exists(scanFolder) = False Then
                    Portal.Trace.Log("The specified directory '" & scanFolder & "' doesn't exist.", Me)
                    MsgBox(FAILED_CHECKLOG, MENU_IMPORTSCANFOLDER)
                    Exit Sub
                End If

                Dim scanDirectory As New DirectoryInfo(scanFolder)
                Dim fileinfos As FileInfo() = scanDirectory.GetFiles
                Dim i As Integer = 0

                For Each scannedFile As FileInfo In fileinfos
                    If CreateDocumentAddFile(scannedFile.FullName) = True Then
                        IO.File.Delete(scannedFile.FullName)
                    End If
                    ' Progress counts every file, whether or not it was saved. With 4 files the
                    ' bar receives 1/4, 2/4, 3/4 and then 4/4.
                    i += 1
                    Application.StartItem.UpdateProgressBar(fileinfos.Length, i, MENU_IMPORTSCANFOLDER)
                Next

            Catch ex As Exception
                Portal.Trace.Log(ex)
                MsgBox(FAILED_CHECKLOG, MENU_IMPORTSCANFOLDER)
            Finally
                Application.EndHourglass()
                Application.StatusProgressVisible = False
            End Try
        End Sub

        ''' <summary>
        ''' Creates a new scanned-document item, fills in its name, type and size, attaches the file
        ''' and saves it. Returns False when the file is missing or the item could not be created.
        ''' The item is closed even if attaching or saving throws, and the exception then reaches
        ''' the caller.
        ''' </summary>
        Public Shared Function CreateDocumentAddFile(ByVal fileName As String, Optional ByVal documentName As String = Nothing) As Boolean
            Dim result As Boolean = False
            If File.Exists(fileName) = True Then
                Dim doc As DocumentBase = CType(BW2Browser.Portal.CurrentInstance.CreateItem(BO_GUID_SCANNED_DOCUMENT, False), DocumentBase)
                If doc IsNot Nothing Then
                    Dim myFile As New FileInfo(fileName)
                    ' For Invoice.pdf with no documentName, Document_Name is Invoice and
                    ' Document_Type is .pdf, with the dot kept. When documentName is Scan_x.tif,
                    ' the name and type come from it, while Document_Size and the content still
                    ' come from the real file.
                    If documentName Is Nothing Then
                        doc.Properties.Item("Document_Name").Value = myFile.Name.Substring(0, myFile.Name.Length - myFile.Extension.Length)
                        doc.Properties.Item("Document_Type").Value = myFile.Extension
                    Else
                        Dim myName As New FileInfo(documentName)
                        doc.Properties.Item("Document_Name").Value = myName.Name.Substring(0, myName.Name.Length - myName.Extension.Length)
                        doc.Properties.Item("Document_Type").Value = myName.Extension
                    End If
                    doc.Properties.Item("Document_Size").Value = myFile.Length
                    Try
                        doc.SetDocument(fileName)
                        result = doc.Save()
                    Finally
                        doc.Close()
                    End Try
                End If
            End If
            Return result
        End Function

        ''' <summary>
        ''' Reacts only to SelectRow events from TreeGrids whose name does not start with an
        ''' underscore. It closes the previously previewed document, then opens the selected item
        ''' read-only, and the CurrentDocument setter shows it.
        ''' </summary>
        Protected Overrides Sub OnControlEvent(ByVal sender As Control, ByVal e As ControlEventArg)
            MyBase.OnControlEvent(sender, e)

            If TypeOf (sender) Is TreeGrid AndAlso Not sender.Name.StartsWith("_", StringComparison.Ordinal) Then
                If e.Name = "SelectRow" Then
                    Dim id As Long = CType(sender, TreeGrid).SelectedItemID
                    Dim boId As Long = CType(sender, TreeGrid).SelectedItemBOID

                    If CurrentDocument IsNot Nothing Then
                        CurrentDocument.Close()
                    End If

                    CurrentDocument = Portal.OpenItem(id, boId, BusinessItem.OpenStyle.OpenReadOnly)
                End If
            End If
        End Sub

        ''' <summary>
        ''' Handles the viewer's SaveImage event. It collects the viewer's per-page image files,
        ''' merges them into a TIFF under the portal temp path, and replaces the current document's
        ''' content with that file. Failed deletes of temporary files are only logged, so they do
        ''' not abort the save.
        ''' </summary>
        Private Sub SaveNewImage(ByVal sender As Object, ByVal e As SaveImageEventArgs)
            Application.Hourglass()

            Try
                ' The merged file gets a unique name, so saves never share a temporary path.
                Dim random As New Random()
                Dim currentmultiPageTiffPath As String = IO.Path.Combine(Portal.TempPath, System.Guid.NewGuid().ToString() + ".tif")
                Dim fileList As List(Of String) = _previewWindowsControl.GetImageFilePathList(random)
                ImageConversions.SaveAsMultipageTiff(fileList, currentmultiPageTiffPath)
                For Each tempPath As String In fileList
                    Try
                        IO.File.Delete(tempPath)
                    Catch ex As Exception
                        Portal.Trace.Log(ex, "Failed to delete temporary image file")
                    End Try
                Next

                ' If this call throws, the merged file stays in the temp path, and Finally only
                ' clears the hourglass.
                CurrentDocument.ReplaceDocument(currentmultiPageTiffPath)
                Try
                    IO.File.Delete(currentmultiPageTiffPath)
                Catch ex As Exception
                    Portal.Trace.Log(ex, "Failed to delete temporary image file")
                End Try

                ' Reloads the viewer from a fresh copy of the replaced content and positions it at
                ' e.CurrentFrame.
                Dim currentPreviewFile As String = _currentDocument.GetDocumentCopy
                _previewWindowsControl.LoadContent(currentPreviewFile, e.CurrentFrame)
            Finally
                Application.EndHourglass()
            End Try
        End Sub

    End Class
End Namespace
