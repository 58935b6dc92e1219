' Edits a printer mapping together with the page settings stored for it in twofPrinterSettings. A
' settings row is either general, with an empty computer name, or belongs to the current machine.
' OnCreate loads the best matching row into three runtime properties, the setup button replaces
' the stored XML through PrinterPageSettings, and OnSaveInternal decides whether to create, update
' or delete settings rows in the same database script as the mapping. The shared OnDeleteItem asks
' for confirmation before a mapping with stored page settings is deleted.
Imports OblaTec.BW2Browser
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Forms
Imports OblaTec.BW2Global

Namespace Reports
    Public Class PrinterMapping
        Inherits BusinessSuiteBase

        ''' <summary>
        ''' The runtime properties are added before the ID check so that new items have them too.
        ''' Only saved mappings look up existing settings.
        ''' </summary>
        Protected Overrides Sub OnCreate()
            MyBase.OnCreate()

            Properties.Add("Runtime_PrinterSetting_ID", BusinessProperty.BusinessPropertyDataTypeEnum.tInteger, True, OblaTec.BW2Browser.Infos.PropertyInfo.ContentType.ctNormal)
            Properties.Add("Runtime_PrinterSetting_PageSettingsStream", BusinessProperty.BusinessPropertyDataTypeEnum.tString, True, OblaTec.BW2Browser.Infos.PropertyInfo.ContentType.ctNormal).MustNotSave = False
            Properties.Add("Runtime_PrinterSetting_ApplyToAll", BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean, True, OblaTec.BW2Browser.Infos.PropertyInfo.ContentType.ctNormal).MustNotSave = False

            ' A new mapping has no settings rows yet, so its runtime fields stay unset.
            If Me.ID = 0 Then Exit Sub

            ' Check if current user has a corresponding Printer Setting with PrinterSetting_ComputerName = Current Computer/No Value
            Dim TME_Result As Tools.Table = Me.Portal.GetTable($"SELECT TOP 1 PrinterSetting_ID, PrinterSetting_ComputerName, PrinterSetting_PageSettingsStream
FROM twofPrinterSettings
WHERE PrinterSetting_BOID = {Nortavex.Business.Constants.Common.Objects.PrinterSettings.Id}
AND PrinterSetting_PrinterMapping_ID = {Me.ID}
AND (PrinterSetting_ComputerName = '' OR PrinterSetting_ComputerName = {BW2GlobalModule.CDBStr(System.Environment.MachineName)})
ORDER BY PrinterSetting_ComputerName DESC")

            ' Sorting by computer name in descending order puts this machine's row ahead of the
            ' general row with an empty name, so TOP 1 prefers the local row whenever both exist.
            If TME_Result IsNot Nothing AndAlso TME_Result.RowCount > 0 Then
                Me.Properties("Runtime_PrinterSetting_ID").Value = TME_Result.GetValueAsInt64(0, "PrinterSetting_ID")

                Dim strStream As String = TME_Result.GetValueAsString(0, "PrinterSetting_PageSettingsStream")
                Me.Properties("Runtime_PrinterSetting_PageSettingsStream").Value = strStream
                ' The loaded stream is also stored as OriginalValue, so the property starts out
                ' equal to its baseline.
                Me.Properties("Runtime_PrinterSetting_PageSettingsStream").OriginalValue = strStream

                Dim CurrentPrinterComputer As String = TME_Result.GetValueAsString(0, "PrinterSetting_ComputerName")
                ' ApplyToAll is True only when the row found is the general one with an empty
                ' computer name.
                Me.Properties("Runtime_PrinterSetting_ApplyToAll").Value = String.IsNullOrEmpty(CurrentPrinterComputer)
                Me.Properties("Runtime_PrinterSetting_ApplyToAll").OriginalValue = String.IsNullOrEmpty(CurrentPrinterComputer)

            End If
        End Sub

        Protected Overrides Sub OnControlEvent(sender As Control, e As ControlEventArg)
            MyBase.OnControlEvent(sender, e)
            If e.Name = "Click" AndAlso sender.Name = "buttonLocalPrinterSetup" Then

                Dim xmlConfig As String = CStr(Me.Properties("Runtime_PrinterSetting_PageSettingsStream").Value)

                ' Perfome real setup
                Dim PPS As New PrinterPageSettings
                ' OpenSettings shows the print dialog seeded from the current XML. An empty or
                ' unreadable stream opens the dialog with default settings instead.
                Dim Result As PrinterPageSettings.PrinterPageSettingsResult = PPS.OpenSettings(xmlConfig)

                ' Set new value
                If Result.HasChanged Then
                    ' Only a confirmed dialog changes the stream and the mapping's printer name;
                    ' cancelling keeps both.
                    Me.Properties("Runtime_PrinterSetting_PageSettingsStream").Value = Result.XmlConfig
                    Me.Properties("PrinterMapping_PrinterName").Value = Result.PrinterName
                End If

            End If
        End Sub

        ''' <summary>
        ''' The base save runs first, and the settings rows below are added to the same dbs so they
        ''' are written with the mapping.
        ''' </summary>
        Protected Overrides Sub OnSaveInternal(dbs As OblaTec.BW2Browser.Database.DBScript, propertyResolver As System.Collections.Hashtable)
            MyBase.OnSaveInternal(dbs, propertyResolver)
            Dim PrinterSetting_ID As Long = CLng(Me.Properties("Runtime_PrinterSetting_ID").Value)
            Dim PrinterSettingsItem As BusinessItem = Nothing

            Try
                Dim blnApplyToAllUsers As Boolean = CBool(Me.Properties("Runtime_PrinterSetting_ApplyToAll").Value)
                Dim intLocalPrinterSettingID, intGeneralSettingID As Long
                intLocalPrinterSettingID = 0
                intGeneralSettingID = 0

                ' Check if the user has an entry for this particular printer mapping
                Dim tablePrinterSettings As Tools.Table = Me.Portal.GetTable("SELECT PrinterSetting_ID, PrinterSetting_ComputerName FROM twofPrinterSettings " &
                                                                         " WHERE PrinterSetting_BOID = " & CStr(Me.Portal.GetItemIDbyGUID("2482b2c8-b9ea-49fc-bae7-16e19ab947c7")) &
                                                                         " AND PrinterSetting_PrinterMapping_ID = " & CStr(Me.ID) &
                                                                         " AND (PrinterSetting_ComputerName = '' OR PrinterSetting_ComputerName = " & CDBStr(System.Environment.MachineName) & ")")

                ' Each row is either general or for this machine. If several rows of one kind
                ' exist, the last one read wins.
                If tablePrinterSettings IsNot Nothing AndAlso tablePrinterSettings.RowCount > 0 Then ' Name (empty) = Computer Name
                    For iRow As Integer = 0 To tablePrinterSettings.RowCount - 1 Step 1
                        Dim ComputerName As String = CStr(tablePrinterSettings.GetValue(iRow, "PrinterSetting_ComputerName"))
                        If String.IsNullOrEmpty(ComputerName) Then ' Apply to all users
                            intGeneralSettingID = CLng(tablePrinterSettings.GetValue(iRow, "PrinterSetting_ID"))
                        Else
                            intLocalPrinterSettingID = CLng(tablePrinterSettings.GetValue(iRow, "PrinterSetting_ID"))
                        End If
                    Next
                End If

                Dim blnCreateGeneralSetting, blnCreateLocalSetting As Boolean
                blnCreateGeneralSetting = False
                blnCreateLocalSetting = False
                Dim blnSaveOnGeneralSetting, blnSaveOnLocalSetting, blnDeleteLocalSetting As Boolean
                blnSaveOnGeneralSetting = False
                blnSaveOnLocalSetting = False
                blnDeleteLocalSetting = False

                ' Exactly one create-or-update flag is set. A general setting deletes any local
                ' row and creates or updates the general row, while a local setting creates or
                ' updates only this machine's row and leaves any general row alone. For example, a
                ' mapping with only a local row that is switched to ApplyToAll has that row
                ' deleted and a new general row created.
                If blnApplyToAllUsers Then 'General Setting
                    If intLocalPrinterSettingID <> 0 Then blnDeleteLocalSetting = True
                    If intGeneralSettingID = 0 Then ' Check if there is already a General Setting
                        blnCreateGeneralSetting = True
                    Else
                        blnSaveOnGeneralSetting = True
                    End If
                Else ' Just for this machine
                    If intLocalPrinterSettingID = 0 Then
                        blnCreateLocalSetting = True
                    Else
                        blnSaveOnLocalSetting = True
                    End If
                End If

                ' Delete the old Printer Setting if the user moves from Local to Global
                If blnDeleteLocalSetting Then dbs.AddDeleteItemUnchecked(intLocalPrinterSettingID, Me.Portal.GetItemIDbyGUID("2482b2c8-b9ea-49fc-bae7-16e19ab947c7"))

                If blnCreateGeneralSetting OrElse blnCreateLocalSetting Then
                    ' Save on General Setting

                    Dim PrinterMappingId As Object
                    ' An unsaved mapping has ID 0, so the new settings row points to it through a
                    ' ResolveID on its UniqueId, resolved when dbs runs.
                    If Me.ID <> 0 Then
                        PrinterMappingId = Me.ID
                    Else
                        PrinterMappingId = New ResolveID(Me.UniqueId)
                    End If
                    PrinterSettingsItem = Me.Portal.CreateItem("2482b2c8-b9ea-49fc-bae7-16e19ab947c7", False)
                    ' Edit for specific Printer/User
                    If blnCreateGeneralSetting Then
                        ' General rows get no computer name; local rows get this machine's name.
                        PrinterSettingsItem.Properties("PrinterSetting_ComputerName").Value = Nothing
                    Else
                        PrinterSettingsItem.Properties("PrinterSetting_ComputerName").Value = System.Environment.MachineName
                    End If
                    PrinterSettingsItem.Properties("PrinterSetting_PrinterMapping_ID").Value = PrinterMappingId
                    PrinterSettingsItem.Properties("PrinterSetting_PageSettingsStream").Value = Me.Properties("Runtime_PrinterSetting_PageSettingsStream").Value
                    PrinterSettingsItem.SaveAndCloseToDBScript(dbs)


                End If

                If blnSaveOnLocalSetting OrElse blnSaveOnGeneralSetting Then

                    If blnSaveOnLocalSetting Then
                        ' The existing row is opened for writing and only its page settings stream
                        ' is replaced; its computer name is not changed.
                        PrinterSettingsItem = Me.OpenItem(intLocalPrinterSettingID, BusinessItem.OpenStyle.OpenForWrite)
                    Else
                        PrinterSettingsItem = Me.OpenItem(intGeneralSettingID, BusinessItem.OpenStyle.OpenForWrite)
                    End If
                    PrinterSettingsItem.Properties("PrinterSetting_PageSettingsStream").Value = Me.Properties("Runtime_PrinterSetting_PageSettingsStream").Value

                    PrinterSettingsItem.SaveAndCloseToDBScript(dbs)

                End If
            Finally
                ' Because the create and update branches exclude each other, this variable holds
                ' at most one item. It is closed here if a save threw before closing it.
                If Not PrinterSettingsItem Is Nothing AndAlso Not PrinterSettingsItem.IsClosed Then PrinterSettingsItem.Close()
            End Try

        End Sub

        ''' <summary>
        ''' Non-interactive deletes skip the question. The count covers rows for every computer,
        ''' general and local alike, that have a non-null stream, unlike the per-machine lookups
        ''' above.
        ''' </summary>
        Public Shared Sub OnDeleteItem(ItemID As Long, BOI As OblaTec.BW2Browser.Infos.BusinessObjectInfo, DeleteInfo As OblaTec.BW2Browser.DeleteInfo)
            If DeleteInfo.Portal.Application.Interactive Then
                Dim LocalPrinterSettingExists As Integer = CInt(CType(BOI, OblaTec.BW2Browser.Infos.StreamBasedInfo).Portal.GetSQLValue("SELECT COUNT(*) FROM twofPrinterSettings WHERE PrinterSetting_PrinterMapping_ID = " & CStr(ItemID) & " AND PrinterSetting_PageSettingsStream IS NOT NULL"))

                If LocalPrinterSettingExists > 0 Then
                    ' The message box defaults to No. Any answer but Yes throws
                    ' BW2CancelledException, which stops the deletion.
                    If DeleteInfo.Portal.Application.StartItem.MsgBox("AskDeleteLocalPrinterSettings", "Delete", MessageBoxStyle.Question, MessageBoxButtonStyle.YesNo) <> MessageBoxButton.Yes Then
                        Throw New OblaTec.BW2Browser.BusinessObjects.BW2CancelledException("User cancelled", Nothing)
                    End If
                End If

            End If
        End Sub

    End Class
End Namespace
