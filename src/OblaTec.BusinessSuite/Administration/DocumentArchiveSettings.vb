' Holds document archive settings as three runtime properties that are declared and then seeded
' from portal registry entries when the item is created. On the OK button it shows a backup
' warning and closes with an OK result only on a Yes answer. The properties exist only after
' OnCreate has run, since it both declares and fills them.
Namespace Administration
Public Class DocumentArchiveSettings
    Inherits BusinessSuiteBase

    Protected Overrides Sub OnCreate()
        MyBase.OnCreate()

        Properties.Add("Runtime_Extensions", BW2Browser.BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tString, True, BW2Browser.Infos.PropertyInfo.ContentType.ctNormal, 0)
        Properties.Add("Runtime_MinimumSize", BW2Browser.BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tInteger, True, BW2Browser.Infos.PropertyInfo.ContentType.ctNormal, 0)
        Dim prop As BW2Browser.BusinessObjects.BusinessProperty = Properties.Add("Runtime_Identifier_ID", BW2Browser.BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tGUID, True, BW2Browser.Infos.PropertyInfo.ContentType.ctNormal, 0)
        prop.BrowseGUID = "bb649cc9-0a13-4a78-9b3d-f13a2aff8e5b"
        ' Limits the identifier to values matching a where clause built from the same browse GUID
        ' used for lookup.
        prop.UserValidationRuleSQL = BusinessSuiteBase.GetIdentifierSqlWhere("bb649cc9-0a13-4a78-9b3d-f13a2aff8e5b", Nothing, "d7cd96a8-bd8c-484f-a0ea-35bd005f9ab8") 'BusinessSuiteID

        Dim extension = Portal.RegistryEntry("b8411c3a-08a1-42d0-960a-712a92a7269c")
        ' CType turns a Nothing registry value into 0; a value that cannot convert to Int64 throws
        ' here.
        Dim fileSize = CType(Portal.RegistryEntry("4c0ecf7a-1559-49fd-bcd0-c2e729bc7927"), Int64)

        Properties("Runtime_Extensions").Value = extension
        Properties("Runtime_MinimumSize").Value = fileSize
    End Sub

    Protected Overrides Sub OnControlEvent(sender As BW2Browser.Forms.Control, e As BW2Browser.Forms.ControlEventArg)
        MyBase.OnControlEvent(sender, e)

        If e.Name = "Click" AndAlso sender.Name = "ButtonOK" Then
            If MsgBox("DocumentArchiveDirectoryBackupWarning", "ArchiveDirectoryBackupWarningTitle", BW2Browser.Forms.MessageBoxStyle.Question, BW2Browser.Forms.MessageBoxButtonStyle.OKOnly, Nothing, "") = BW2Browser.Forms.MessageBoxButton.Yes Then
                ' Any answer other than Yes leaves DialogResult unchanged, so the dialog stays
                ' open.
                DialogResult = BW2DialogResult.OK
            End If
        End If


    End Sub
End Class
End Namespace
