' Two interactive actions let the user pick a folder and then walk it recursively inside a
' cancellable background process. ImportLibraryItem creates a folder node for each subfolder and a
' document for each file, while RepairFolderImport matches the files against documents already
' linked to existing nodes and restores the content of those whose stored data is missing. Both
' queue their saves in one DBScript that opens a transaction first and is executed only after the
' whole walk. Progress is counted in bytes: CountFileSizes totals the tree beforehand, currentPos
' is carried ByRef through the recursion, and FormatFileSize renders both values. A cancel raises
' BW2CancelledException, which unwinds the recursion to the action's Catch, so dbs.Execute is
' never reached.
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser
Imports OblaTec.BW2Browser.Database
Imports OblaTec.BW2Browser.Tools
Imports OblaTec.BW2Global
Imports System.IO
Imports OblaTec.BW2Browser.Controls.QueryControl.QueryClauses
Imports Nortavex
Imports Nortavex.BW2Client.Extensions
Imports Nortavex.Business.CRM.Documents
Imports Nortavex.Business

Public Class Identifier
    Inherits IdentifierBase

#Region " ImportFolder "

    <CallableAction(CallableActionMode.Interactive)>
    Public Sub ImportLibraryItem()

        Dim oDialog As New FolderBrowserDialog
        Dim res As DialogResult

        ' The hourglass is switched off only while the modal dialog is open, and the Finally block
        ' restores it even if the dialog throws.
        Try
            Application.EndHourglass()
            res = oDialog.ShowDialog()
        Finally
            Application.Hourglass()
        End Try

        ' Any result other than OK ends the action without doing any work.
        If res = DialogResult.OK Then
            Dim d As DirectoryInfo = New DirectoryInfo(oDialog.SelectedPath)

            ExecuteAsBackgroundProcess(New BackgroundProcessSettings With {.Title = GetCaptionByKey("ImportLibraryItem"),
                                           .IconName = "importfolder",
                                       .TitleIconName = "filetransfer",
                                           .IsAllowCancel = True, .IsAskOnCancel = True,
                                           .KeepOpenOptions = BackgroundProcessKeepOpenOptions.KeepOpenCompleted Or BackgroundProcessKeepOpenOptions.None},
                                       Sub(backgroundProcess)

                                           backgroundProcess.SetStatusInfo(Portal.Cache.GetItemTextMedium(ID))

                                           Try
                                               Using dbs As DBScript = Portal.CreateDBScript()
                                                   ' Every item created during the walk is only queued
                                                   ' in the script, and all of it is written in one
                                                   ' transaction when Execute runs.
                                                   dbs.AddBeginTransaction()
                                                   dbs.AddCommitAllTransactionsOnExecute()

                                                   ' pathLength is the root's own path length, so the
                                                   ' root gets no node and relative paths are taken by
                                                   ' cutting off that prefix; the byte counter starts
                                                   ' at 0 and the total from CountFileSizes is the 100%
                                                   ' mark.
                                                   ImportFolder(Me, ID, dbs, d, 0, Identifier.CountFileSizes(d), d.FullName.Length, backgroundProcess)
                                                   backgroundProcess.SetInfoLine1(GetCaptionByKey("ExecutingDBRequest"))
                                                   backgroundProcess.SetInfoLine2(String.Empty)
                                                   ' This is reached only after the complete walk; a
                                                   ' cancel thrown earlier skips it, and nothing queued
                                                   ' is written.
                                                   dbs.Execute()
                                               End Using
                                           Catch exc As BW2CancelledException
                                               ' Only cancellation is caught here and shown as a
                                               ' note on the second info line; any other exception
                                               ' propagates.
                                               backgroundProcess.SetInfoLine2("(" & GetCaptionByKey("Cancelled") & ")")
                                           End Try

                                       End Sub)
        End If
    End Sub

    <CallableAction(CallableActionMode.Interactive)>
    Public Sub RepairFolderImport()

        Dim oDialog As New FolderBrowserDialog
        Dim res As DialogResult

        Try
            Application.EndHourglass()
            res = oDialog.ShowDialog()
        Finally
            Application.Hourglass()
        End Try

        If res = DialogResult.OK Then
            Dim d As DirectoryInfo = New DirectoryInfo(oDialog.SelectedPath)

            ExecuteAsBackgroundProcess(New BackgroundProcessSettings With {.Title = GetCaptionByKey("ImportLibraryItem"),
                                           .IconName = "importfolder",
                                       .TitleIconName = "filetransfer",
                                           .IsAllowCancel = True, .IsAskOnCancel = True,
                                           .KeepOpenOptions = BackgroundProcessKeepOpenOptions.KeepOpenCompleted Or BackgroundProcessKeepOpenOptions.None},
                                       Sub(backgroundProcess)

                                           backgroundProcess.SetStatusInfo(Portal.Cache.GetItemTextMedium(ID))

                                           Try
                                               Using dbs As DBScript = Portal.CreateDBScript()
                                                   dbs.AddBeginTransaction()
                                                   dbs.AddCommitAllTransactionsOnExecute()

                                                   ' Here ID must convert to the Long parameter,
                                                   ' because the repair walk starts from an existing
                                                   ' node and never creates one.
                                                   RepairImportFolder(Me, ID, dbs, d, 0, Identifier.CountFileSizes(d), d.FullName.Length, backgroundProcess)
                                                   backgroundProcess.SetInfoLine1(GetCaptionByKey("ExecutingDBRequest"))
                                                   backgroundProcess.SetInfoLine2(String.Empty)
                                                   dbs.Execute()
                                               End Using
                                           Catch exc As BW2CancelledException
                                               backgroundProcess.SetInfoLine2("(" & GetCaptionByKey("Cancelled") & ")")
                                           End Try

                                       End Sub)

        End If

    End Sub


    ''' <summary>
    ''' Divides both values by 1024 while the total exceeds 1024, up to GB, so pos and total share
    ''' one unit. Example: pos 524288 and total 3145728 give 512/3072 KB, then 0.5/3 MB, which
    ''' prints as "0.5/3.0 MB" with the current culture's separators.
    ''' </summary>
    Public Shared Function FormatFileSize(ByVal pos As Long, Optional total As Long = 0) As String
        Dim ftotal As Double = total
        Dim fpos As Double = pos
        Dim idx As Integer = 0
        Dim isInRel As Boolean = True
        ' A total of 0 means there is no total, so pos alone picks the unit; for example, 2048
        ' prints as "2.0 KB".
        If total = 0 Then
            isInRel = False
            total = pos
            ftotal = pos
        End If
        Dim names() As String = {"B", "KB", "MB", "GB"}
        While ftotal > 1024 AndAlso idx < names.GetUpperBound(0)
            idx += 1
            ftotal = ftotal / 1024
            fpos = fpos / 1024
        End While
        Dim formatPattern As String = "#,##0"
        ' Plain bytes print without a decimal. Because the loop tests for more than 1024, exactly
        ' 1024 stays "1,024 B".
        If idx > 0 Then formatPattern &= ".0"
        Dim res As String
        If isInRel Then
            res = Format(fpos, formatPattern) & "/" & Format(ftotal, formatPattern) & " " & names(idx)
        Else
            res = Format(fpos, formatPattern) & " " & names(idx)
        End If
        Return res
    End Function

    ''' <summary>
    ''' Recursively sums the lengths of all files in the directory and in every subdirectory below
    ''' it.
    ''' </summary>
    Public Shared Function CountFileSizes(ByVal Dir As DirectoryInfo) As Long
        Dim l As Long = 0
        Dim s As FileInfo
        For Each s In Dir.GetFiles
            l += s.Length
        Next
        Dim subDir As DirectoryInfo
        For Each subDir In Dir.GetDirectories
            l += Identifier.CountFileSizes(subDir)
        Next
        Return l
    End Function

    ''' <summary>
    ''' A node is created for every folder below the selected root; the root folder uses
    ''' parentID as it is, and each subfolder receives its own node as parentID.
    ''' </summary>
    Public Shared Sub ImportFolder(ByVal item As BusinessItem, ByVal parentID As Object, ByVal dbs As DBScript, ByVal dir As DirectoryInfo, ByRef currentPos As Long, ByVal total As Long, pathLength As Integer,
                            backgroundProcess As IBackgroundProcess)
        ' The root's FullName length equals pathLength, so only subfolders get a node; parentID is
        ' ByVal, so it is replaced only for this level and its children.
        If dir.FullName.Length > pathLength Then
            Dim bi As BusinessItem = item.CreateItem("bb649cc9-0a13-4a78-9b3d-f13a2aff8e5b", True)
            bi.Properties.Item("Dimension_Parent_Dimension_ID").Value = parentID
            bi.Properties.Item("Caption_Caption01").Value = dir.Name
            bi.SaveAndCloseToDBScript(dbs, False)
            ' The node exists only in the script so far, so its children refer to it through a
            ' ResolveID of its UniqueId.
            parentID = New ResolveID(bi.UniqueId)
        End If

        Dim relDir As String = ""
        Try
            If dir.FullName.Length > pathLength Then
                ' Gives the parent's path relative to the root with leading separators trimmed;
                ' for root C:\Lib and folder C:\Lib\A\B, Substring(6) of C:\Lib\A is "\A", which
                ' becomes "A". Any failure leaves relDir empty.
                relDir = dir.Parent.FullName.Substring(pathLength).TrimStart("\/".ToCharArray)
            End If
        Catch
            relDir = ""
        End Try
        backgroundProcess.SetStatusInfo(relDir)
        backgroundProcess.SetInfoLine1(dir.Name)
        backgroundProcess.SetInfoLine2(String.Empty)
        backgroundProcess.SetProgressText(FormatFileSize(currentPos, total))
        ' Checked before the files are processed; the exception unwinds every level of the
        ' recursion.
        If backgroundProcess.CancellationToken.IsCancellationRequested Then Throw New BW2CancelledException("UserCancelled", Nothing)

        For Each s As FileInfo In dir.GetFiles
            backgroundProcess.SetInfoLine2(s.Name)
            Dim bi As Documents.DocumentBase = item.CreateItem("d7cd96a8-bd8c-484f-a0ea-35bd005f9ab8", True)
            Dim dstPath As String = bi.GetLocalCopyPath & s.Name
            Try
                ' A failure on one file is logged, and the walk goes on; that file's bytes still
                ' count toward progress.
                AddFileToIdent(bi, dbs, parentID, s, dir.FullName, False)
            Catch exc As Exception
                dbs.Portal.Trace.Log(exc, "Error importing file: " & s.FullName, Nothing)
            End Try
            ' Clears ReadOnly so Delete can succeed, then removes the file at the document's local
            ' copy path and its directory; any failure here, for example a missing file or a
            ' directory that is not empty, is ignored.
            Try
                Dim file As New FileInfo(dstPath)
                file.Attributes = file.Attributes And (Not (FileAttributes.ReadOnly))
                file.Delete()
                file.Directory.Delete()
            Catch exc As Exception
            End Try
            currentPos += s.Length
            ' Percent is bytes done × 100 / total, for example 250 of 1000 gives 25. Math.Max
            ' keeps the divisor at least 1 when the tree holds only empty files.
            backgroundProcess.SetProgressPercent(currentPos * 100 / Math.Max(1, total))
            backgroundProcess.SetProgressText(FormatFileSize(currentPos, total))
            If backgroundProcess.CancellationToken.IsCancellationRequested Then Throw New BW2CancelledException("UserCancelled", Nothing)
        Next
        For Each subDir As DirectoryInfo In dir.GetDirectories
            ' Because currentPos is ByRef, the byte count continues across subfolders; each
            ' subfolder is placed under this folder's node.
            ImportFolder(item, parentID, dbs, subDir, currentPos, total, pathLength, backgroundProcess)
            If backgroundProcess.CancellationToken.IsCancellationRequested Then Throw New BW2CancelledException("UserCancelled", Nothing)
        Next
    End Sub


    ''' <summary>
    ''' Creates nothing. parentID is the ID of an existing node, and each file is matched by name
    ''' plus extension and by size against the documents linked to that node; documents whose data
    ''' is missing get the file's content again, and files or documents left without a match are
    ''' only logged.
    ''' </summary>
    Public Shared Sub RepairImportFolder(ByVal item As BusinessItem, ByVal parentID As Long, ByVal dbs As DBScript, ByVal dir As DirectoryInfo, ByRef currentPos As Long, ByVal total As Long, pathLength As Integer,
                            backgroundProcess As IBackgroundProcess)

        Dim relDir As String = ""
        Try
            If dir.FullName.Length > pathLength Then
                relDir = dir.Parent.FullName.Substring(pathLength).TrimStart("\/".ToCharArray)
            End If
        Catch
            relDir = ""
        End Try
        backgroundProcess.SetStatusInfo(relDir)
        backgroundProcess.SetInfoLine1(dir.Name)
        backgroundProcess.SetInfoLine2(String.Empty)
        backgroundProcess.SetProgressText(FormatFileSize(currentPos, total))
        If backgroundProcess.CancellationToken.IsCancellationRequested Then Throw New BW2CancelledException("UserCancelled", Nothing)

        Dim files As FileInfo() = dir.GetFiles()
        ' IsLost is 1 when the document has no Guid or no data row with that Guid. Name+Type
        ' recreates FileInfo.Name, because AddFileToIdent stores the name without its extension
        ' and the extension, with its dot, as the type.
        Dim tbl_Docs As Table = dbs.Portal.GetTableNoCacheUpdate("SELECT Document_Name+Document_Type AS Document_FullName, Document_Size, Document_ID, Document_BOID, DocumentLink_Item_ID, IsLost = CASE WHEN Document_Guid IS NULL OR NOT EXISTS (SELECT * FROM terpDocumentsData WHERE DocumentData_Document_Guid=Document_Guid) THEN 1 ELSE 0 END FROM terpDocuments INNER JOIN terpDocumentsLinks ON DocumentLink_Document_ID=Document_ID WHERE DocumentLink_Item_ID=" & parentID)
        ' Keyed on full name and size, so a file whose size changed since the import counts as
        ' unmatched.
        Dim docIndex As MultiKeyIndex = tbl_Docs.GetMultiKeyIndex(New String() {"Document_FullName", "Document_Size"})
        ' Done marks the documents that found their file; the rows without it are reported after
        ' the loop.
        tbl_Docs.Columns.Add("Done", DataTypeEnum.tBoolean)

        For Each s As FileInfo In files

            backgroundProcess.SetInfoLine2(s.Name)
            item.Application.DoEvents(True)

            ' A negative index means that no document has this name and size.
            Dim index As Integer = docIndex.GetRowIndex(New Object() {s.Name, s.Length})
            If index < 0 Then
                ' 1. Not found rows
                dbs.Portal.Trace.Log("New or unmatched file: " & s.FullName, Nothing)
            Else
                If CBool(tbl_Docs.GetValue(index, "IsLost")) Then
                    ' 2. Found rows with empty content
                    Try
                        ' The document is reopened by ID and BOID, its content is replaced from
                        ' the file, and its save is queued in the same script; Done is set only if
                        ' all of this succeeds.
                        Dim bi As Documents.DocumentBase = dbs.Portal.OpenItem(CLng(tbl_Docs.GetValue(index, "Document_ID")), CLng(tbl_Docs.GetValue(index, "Document_BOID")), BusinessItem.OpenStyle.Normal)
                        bi.SetDocument(s.FullName)
                        bi.SaveAndCloseToDBScript(dbs, False)
                        tbl_Docs.SetValue(index, "Done", True)
                    Catch ex As Exception
                        dbs.Portal.Trace.Log(ex, "Error setting file content: " & s.FullName, Nothing)
                    End Try
                Else
                    ' 3. Found rows with non-empty content
                    tbl_Docs.SetValue(index, "Done", True)
                End If
            End If

            ' Every file counts toward progress, whether it matched or not.
            currentPos += s.Length
            backgroundProcess.SetProgressPercent(currentPos * 100 / Math.Max(1, total))
            backgroundProcess.SetProgressText(FormatFileSize(currentPos, total))
            If backgroundProcess.CancellationToken.IsCancellationRequested Then Throw New BW2CancelledException("UserCancelled", Nothing)
        Next

        ' 4. Found rows that do not have files

        For i As Integer = 0 To tbl_Docs.RowCount - 1
            ' The rows still not Done had no matching file, or their repair failed; column 0 is
            ' Document_FullName.
            If Not CBool(tbl_Docs.GetValue(i, "Done")) Then
                dbs.Portal.Trace.Log("Still unresolved file: " & CStr(tbl_Docs.GetValue(i, 0)) & " in " & dbs.Portal.Cache.GetItemTextLong(CLng(tbl_Docs.GetValue(i, "DocumentLink_Item_ID"))), Nothing)
            End If
        Next

        For Each subDir As DirectoryInfo In dir.GetDirectories

            ' The subfolder's node is looked up under this parent by case-insensitive caption and
            ' by the folder node's business object type.
            Dim subDirIdentId As Long = CLng(dbs.Portal.GetSQLValue("SELECT Dimension_ID FROM terpDimensions INNER JOIN terpCaptions ON Caption_ID=Dimension_ID WHERE Dimension_Parent_Dimension_ID=" & parentID & " AND LOWER(Caption_Caption01)=" & CDBStr(subDir.Name.ToLower(System.Globalization.CultureInfo.InvariantCulture)) & " AND Dimension_BOID=" & dbs.Portal.GetItemIDbyGUID("bb649cc9-0a13-4a78-9b3d-f13a2aff8e5b")))
            ' A result of 0 skips this subfolder and everything below it.
            If subDirIdentId <> 0 Then RepairImportFolder(item, subDirIdentId, dbs, subDir, currentPos, total, pathLength, backgroundProcess)

            If backgroundProcess.CancellationToken.IsCancellationRequested Then Throw New BW2CancelledException("UserCancelled", Nothing)
        Next
    End Sub

    ''' <summary>
    ''' Splits the file name into a name without extension and the extension, for example
    ''' "report.pdf" into "report" and ".pdf", stores the size and content, and queues the save;
    ''' IdentID may be a ResolveID of a node that is not yet written.
    ''' </summary>
    Private Shared Sub AddFileToIdent(ByVal bi As OblaTec.BusinessSuite.Documents.DocumentBase, ByVal dbs As DBScript, ByVal IdentID As Object, ByVal fi As FileInfo, Optional FolderPath As String = "", Optional ByVal isTemplate As Boolean = False)
        bi.Properties.Item("Document_Private_Dimension_ID").Value = "02a9ff71-9dc4-429b-a899-a9bb69e2b77e"
        bi.Properties.Item("Document_Name").Value = fi.Name.Substring(0, fi.Name.Length - fi.Extension.Length)
        bi.Properties.Item("Document_Size").Value = fi.Length
        bi.Properties.Item("Document_Type").Value = fi.Extension
        bi.SetDocument(fi.FullName)
        bi.SaveAndCloseToDBScript(dbs, False)

        ' The link is created after the save so that the document's UniqueId can be referred to
        ' through a ResolveID.
        ContainerFactory.GetItem(Of IDocumentService)(Nothing).CreateLink(dbs, IdentID, New ResolveID(bi.UniqueId))
    End Sub

#End Region

End Class
