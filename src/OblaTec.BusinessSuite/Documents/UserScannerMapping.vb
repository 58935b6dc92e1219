' Backs a page for choosing and test-scanning the user's default scanner. On creation it copies
' the stored scanner ID and name into two runtime properties that the page edits. The select
' button overwrites those properties with a new choice from WiaHelper. Only the save menu writes
' them back to the user's platform settings and persists them, so until then changes live on this
' item alone.
Imports OblaTec.BW2Global
Imports OblaTec.BW2Browser
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Forms
Imports OblaTec.BW2Browser.Infos
Imports OblaTec.BW2Browser.Tools

Namespace Documents
    Public Class UserScannerMapping
        Inherits BusinessSuiteBase

        ''' <summary>
        ''' Keys in the user's platform settings. ScannedDocumentSearch reads and writes the same
        ''' keys, so both classes share one stored default scanner.
        ''' </summary>
        Public Const USER_SETTINGS_DEFAULTSCANNERID As String = "DefaultScannerId"
        Public Const USER_SETTINGS_DEFAULTSCANNERNAME As String = "DefaultScannerName"
        ''' <summary>
        ''' Property names for the editable copies added in OnCreate.
        ''' </summary>
        Private Const RUNTIME_DEFAULTSCANNERID As String = "Runtime_DefaultScannerId"
        Private Const RUNTIME_DEFAULTSCANNERNAME As String = "Runtime_DefaultScannerName"

        ''' <summary>
        ''' Set only when the parent is a UserPlattformSettings item, and cleared in OnClose.
        ''' </summary>
        Private WithEvents m_parent As SystemSolution.UserPlattformSettings

        ''' <summary>Object created.</summary>
        Protected Overrides Sub OnCreate()
            MyBase.OnCreate()
            If TypeOf (Me.Parent) Is SystemSolution.UserPlattformSettings Then
                m_parent = DirectCast(Me.Parent, SystemSolution.UserPlattformSettings)
            End If

            ' Add a copy of all relevant client settings to be displayed and edited on this business item
            '   1. default scanner
            Me.Properties.Add(RUNTIME_DEFAULTSCANNERID, BusinessProperties.GetPropertyDatatype(DataTypeEnum.tString), True).ManagedValue = Portal.User.GetPlattformSetting(USER_SETTINGS_DEFAULTSCANNERID)
            Me.Properties.Add(RUNTIME_DEFAULTSCANNERNAME, BusinessProperties.GetPropertyDatatype(DataTypeEnum.tString), True).ManagedValue = Portal.User.GetPlattformSetting(USER_SETTINGS_DEFAULTSCANNERNAME)

            Me.Menus.Add("SaveAndCloseScannerSettings", "save", "disk", "save")
        End Sub

        Protected Overrides Sub OnClose(ByRef cancel As Boolean)
            MyBase.OnClose(cancel)
            m_parent = Nothing
        End Sub

        Protected Overrides Sub OnFillToolBar()
            MyBase.OnFillToolBar()
            ' Places the save button at the first toolbar position.
            Me.Host.ToolBar.Add(Me.Menus.[Item]("SaveAndCloseScannerSettings"), True, 0)
        End Sub

        Protected Overrides Sub OnMenuItemClickInternal(ByVal sender As MenuItem, ByVal Button As System.Windows.Forms.MouseButtons)
            MyBase.OnMenuItemClickInternal(sender, Button)
            Select Case sender.Key
                Case "SaveAndCloseScannerSettings"
                    MySave()
            End Select
        End Sub

        Protected Overrides Sub OnControlEvent(ByVal sender As Forms.Control, ByVal e As ControlEventArg)
            MyBase.OnControlEvent(sender, e)
            If e.Name = "Click" Then
                If sender.Name = "buttonSelectScanner" Then
                    Dim selectedScanner As String = Me.Properties.Item(RUNTIME_DEFAULTSCANNERID).Value.ToString
                    Dim scanner As String = String.Empty
                    Dim scannerName As String = String.Empty
                    ' The new selection replaces both runtime properties. The display control is
                    ' then refreshed, and the null-conditional skips the refresh when no host is
                    ' attached.
                    WiaHelper.SelectScanner(scanner, scannerName)
                    Me.Properties.Item(RUNTIME_DEFAULTSCANNERID).ManagedValue = scanner
                    Me.Properties.Item(RUNTIME_DEFAULTSCANNERNAME).ManagedValue = scannerName
                    Me.Host?.Control("defaultScanner").Refresh()
                End If
                If sender.Name = "buttonTestScan" Then
                    ' Test scans use the ID currently held on this item, even if it has not been
                    ' saved yet, and write to a TIFF path the user picks.
                    Dim scanner As String = Me.Properties.Item(RUNTIME_DEFAULTSCANNERID).Value.ToString
                    Dim testscan As New System.Windows.Forms.SaveFileDialog
                    testscan.Filter = "tif files (*.tif)|*.tif"
                    testscan.DefaultExt = "*.tif"

                    If testscan.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
                        Me.Application.Hourglass()
                        Try
                            WiaHelper.Scan(Me, scanner, testscan.FileName)
                        Finally
                            Me.Application.EndHourglass()
                        End Try
                    End If
                End If
            End If
        End Sub

        ''' <summary>
        ''' Writes both runtime values back to the user's settings and persists them immediately.
        ''' </summary>
        Private Sub MySave()
            Portal.User.SetPlattformSetting(USER_SETTINGS_DEFAULTSCANNERID, Me.Properties.Item(RUNTIME_DEFAULTSCANNERID).Value.ToString)
            Portal.User.SetPlattformSetting(USER_SETTINGS_DEFAULTSCANNERNAME, Me.Properties.Item(RUNTIME_DEFAULTSCANNERNAME).Value.ToString)
            Portal.User.SavePlattformSettings()
        End Sub
    End Class
End Namespace
