' Sends tracing commands to the server session selected in the sessions grid, and handles exported
' data exchange rows and server log entries. OnCreate registers the menus and binds three of them
' to the grid's context menu. OnMenuItemClick builds a diagnostics command object, turns it into a
' string, and hands it to PostTracingConfigurationRequest. That method posts the string as a
' server event aimed at the selected session. OnControlEvent exports or deletes the selected data
' exchange row and shows the text of a server log row.
Namespace Administration
Public Class TracingConfiguration
    Inherits OblaTec.BW2Browser.BusinessObjects.BusinessItem

    ''' <summary>
    ''' Shared by the context menu bindings and PostTracingConfigurationRequest, so renaming the
    ''' grid means changing it only here.
    ''' </summary>
    Private Const SessionsGridName As String = "TGActiveSessions"

    Protected Overrides Sub OnCreate()
        MyBase.OnCreate()

        Menus.Add("SetTraceSwitch", "SetTraceSwitch", "settings", "")
        AddMenuItemController("SetTraceSwitch", SessionsGridName, "Custom", BW2Browser.BusinessObjects.BusinessItem.MenuItemControllerType.ContextMenu)
        ' ResetAllTraceSwitches gets no context menu controller here, unlike the other three
        ' menus.
        Menus.Add("ResetAllTraceSwitches", "ResetAllTraceSwitches", "undo", "")
        Menus.Add("GetLogs", "GetLogs", "eventlog", "")
        AddMenuItemController("GetLogs", SessionsGridName, "Custom", BW2Browser.BusinessObjects.BusinessItem.MenuItemControllerType.ContextMenu)
        Menus.Add("GetLogList", "GetLogList", "textdoc", "")
        AddMenuItemController("GetLogList", SessionsGridName, "Custom", BW2Browser.BusinessObjects.BusinessItem.MenuItemControllerType.ContextMenu)

    End Sub

    Protected Overrides Sub OnMenuItemClick(ByVal Key As String, ByVal button As System.Windows.Forms.MouseButtons)
        MyBase.OnMenuItemClick(Key, button)

        Select Case Key
            Case "SetTraceSwitch"
                ' The dialog item is created by its GUID and assigned to SetTraceSwitchDialog
                ' through an implicit conversion.
                Dim dialog As SetTraceSwitchDialog = CreateItem("657514f2-cb23-4524-944a-8bd786c290d2", False)
                If dialog.ShowDialog = BW2Browser.BusinessObjects.BusinessItem.BW2DialogResult.OK Then
                    Dim setlevelCmd As New Nortavex.Diagnostics.TracingConfigurationSetSwitchCommand(dialog.SwitchName, dialog.SwitchLevel)
                    PostTracingConfigurationRequest(setlevelCmd.ToString())
                End If
            Case "GetLogList"

                ' The window runs from seven days back to one day ahead, e.g. at noon on the 10th
                ' it covers noon on the 3rd to noon on the 11th.
                Dim datefrom As DateTime = DateTime.Now.AddDays(-7)
                Dim dateto As DateTime = DateTime.Now.AddDays(1)

                Dim cmd As New Nortavex.Diagnostics.TracingConfigurationGetLogListCommand("", datefrom, dateto)
                PostTracingConfigurationRequest(cmd.ToString())

            Case "GetLogs"

                Dim datefrom As DateTime = DateTime.Now.AddDays(-7)
                Dim dateto As DateTime = DateTime.Now.AddDays(1)

                Dim cmd As New Nortavex.Diagnostics.TracingConfigurationGetCommand("getLogs", datefrom, dateto)
                PostTracingConfigurationRequest(cmd.ToString)

            Case "ResetAllTraceSwitches"
                Dim cmd As New Nortavex.Diagnostics.TracingConfigurationCommand("resetAllSwitches")
                PostTracingConfigurationRequest(cmd.ToString)

        End Select
    End Sub

    ''' <summary>
    ''' Posts nothing when no session row is selected, so commands fail silently without a
    ''' selection.
    ''' </summary>
    Private Sub PostTracingConfigurationRequest(ByVal command As String)
        Dim sessionServerID As Int64 = CType(Host.Control(SessionsGridName), BW2Browser.Controls.TreeGrid).SelectedItemID
        If sessionServerID <> NULL_ID Then

            Using dbsql As BW2Browser.Database.DBScript = Portal.CreateDBScript
                dbsql.AddBeginTransaction()
                ' The server event is added to this script, so it is written only when Execute
                ' commits the transaction.
                dbsql.AddCommitAllTransactionsOnExecute()

                Portal.PostServerEventEx(dbsql, BW2Global.ServerEventEnum.TracingConfigurationRequest, Nothing, Nothing, Int64.MaxValue, sessionServerID, "", command)

                dbsql.Execute()
            End Using
        End If
    End Sub

    Protected Overrides Sub OnControlEvent(ByVal sender As BW2Browser.Forms.Control, ByVal e As BW2Browser.Forms.ControlEventArg)
        MyBase.OnControlEvent(sender, e)

        If sender.Name = "TGDataExchange" Then
            If e.Name = "MenuItem.OpenItem" Then
                ' This local reuses the constant's name but holds the ID of the selected data
                ' exchange row.
                Dim SessionsGridName As Int64 = CType(sender, BW2Browser.Controls.TreeGrid).SelectedItemID
                If SessionsGridName <> NULL_ID Then
                    Dim WorkpackageFolder As String = String.Empty
                    ' The last folder used is remembered per user and offered as the chooser's
                    ' starting point.
                    If UserSettings.KeyExists("TracingDataExportFolder") Then
                        WorkpackageFolder = UserSettings.GetString("TracingDataExportFolder")
                    End If
                    WorkpackageFolder = BW2Browser.Tools.FileDialog.ChooseFolder(WorkpackageFolder, "Choose Folder", Environment.SpecialFolder.Desktop, True)
                    ' An empty result from the chooser ends handling without saving or exporting
                    ' anything.
                    If WorkpackageFolder <> "" Then
                        If WorkpackageFolder <> "" Then
                            UserSettings.SetValue("TracingDataExportFolder", WorkpackageFolder)
                            UserSettings.Write()
                        End If

                        ' Only the first row is read. Its columns are the payload bytes at index 0
                        ' and the stored file name at index 1.
                        Dim tbl As BW2Browser.Tools.Table = Portal.GetTableNoCacheUpdate("SELECT DataExchange_Data, DataExchange_Text FROM terpDataExchange WHERE DataExchange_ID = " & SessionsGridName)
                        Dim data() As Byte = tbl.GetValue(0, 0)
                        Dim fileName As String = tbl.GetValue(0, 1)
                        If String.IsNullOrEmpty(fileName) = False Then
                            ' A .logzip payload is unpacked into the folder. Any other payload is
                            ' written as one file under its stored name.
                            If fileName.EndsWith(".logzip", StringComparison.InvariantCultureIgnoreCase) Then
                                Nortavex.Diagnostics.TraceManager.DecompressLogs(WorkpackageFolder, New IO.MemoryStream(data, 0, data.Count, False, True))
                            Else
                                ' A trailing separator keeps the prefix check exact: with base
                                ' C:\Out\, the path C:\Out2\x does not match, though it would
                                ' match C:\Out.
                                Dim baseFolder As String = IO.Path.GetFullPath(WorkpackageFolder)
                                If Not baseFolder.EndsWith(IO.Path.DirectorySeparatorChar.ToString()) Then
                                    baseFolder &= IO.Path.DirectorySeparatorChar.ToString()
                                End If
                                Dim path As String = IO.Path.GetFullPath(IO.Path.Combine(WorkpackageFolder, fileName))
                                ' A stored name that resolves outside the chosen folder, e.g.
                                ' ..\x.log, is skipped without any message.
                                If path.StartsWith(baseFolder, StringComparison.OrdinalIgnoreCase) Then
                                    ' FileMode.Create overwrites an existing file of the same
                                    ' name.
                                    Using fs As New IO.FileStream(path, IO.FileMode.Create)
                                        Dim bw As New IO.BinaryWriter(fs)
                                        bw.Write(data)
                                        bw.Close()
                                    End Using
                                End If
                            End If
                        End If
                    End If
                End If
                ' Marked handled whether or not a file was written, so the base open behaviour
                ' never runs for this grid.
                e.Handled = True
            Else
                If e.Name = "MenuItem.DeleteItem" Then
                    Dim SessionsGridName As Int64 = CType(sender, BW2Browser.Controls.TreeGrid).SelectedItemID
                    If SessionsGridName <> NULL_ID Then
                        Using dbsql As BW2Browser.Database.DBScript = Portal.CreateDBScript()
                            dbsql.AddBeginTransaction()
                            dbsql.AddCommitAllTransactionsOnExecute()
                            ' The selected row is deleted in its own committed transaction before
                            ' the grid is reloaded.
                            dbsql.AddSQL("DELETE FROM terpDataExchange WHERE DataExchange_ID = " & SessionsGridName)
                            dbsql.Execute()
                        End Using
                        CType(sender, BW2Browser.Controls.TreeGrid).RefreshData() 'Force refresh
                    End If
                    e.Handled = True
                End If
            End If
        ElseIf sender.Name = "TGServerLog" Then
            If e.Name = "MenuItem.OpenItem" Then
                e.Handled = True
                ' Shows the ServerLog_Text column of the grid's current inner table row.
                Dim message As String = CType(sender, BW2Browser.Controls.TreeGrid).InnerTable.GetValue("ServerLog_Text")
                MsgBox(message, "PelriVexLog")
            End If
        End If
    End Sub
End Class
End Namespace
