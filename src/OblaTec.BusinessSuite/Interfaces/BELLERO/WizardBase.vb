' Provides a dialog wizard skeleton and one wizard that collects the file and default values for a
' CSV import. WizardBase drives a fixed lifecycle: on create it adds properties and then loads
' saved user settings into them, on layout it fills them, and on hide it saves the settings. A
' click on ButtonOK runs validation before the dialog closes with an OK result. WizardBaublatt
' implements these hooks and enables or locks the second group fields according to the chosen
' format.
Imports OblaTec.BW2Browser
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Forms
Imports OblaTec.BW2Browser.Tools

Namespace Interfaces.BELLERO

  ''' <summary>
  ''' The Overridable hooks are empty here, so subclasses override only the ones they need, and
  ''' calling MyBase from an override does nothing harmful.
  ''' </summary>
  Public Class WizardBase
    Inherits BusinessSuiteBase

#Region "New"

    Public Sub New()
      MyBase.New()

    End Sub

#End Region

#Region "Overrides"

    ''' <summary>
    ''' Properties are added before settings are loaded, because loading writes saved values into
    ''' properties that must already exist.
    ''' </summary>
    Protected Overrides Sub OnCreate()
      MyBase.OnCreate()
      OnAddProperties()
      OnLoadUserSettings()

    End Sub

    ''' <summary>
    ''' Settings are saved each time the form hides, with no check of the dialog result.
    ''' </summary>
    Protected Overrides Sub OnHide()
      MyBase.OnHide()

      OnSaveUserSettings()

    End Sub

    ''' <summary>
    ''' An exception while filling properties is logged and not raised, so the layout goes on with
    ''' whatever values were already set.
    ''' </summary>
    Protected Overrides Sub OnLayout()
      MyBase.OnLayout()

      Try
        OnFillProperties()
      Catch ex As Exception
        Portal.Trace.Log(ex, Me)
      End Try

    End Sub

    ''' <summary>
    ''' Only a Click on ButtonOK is handled. Validation can keep the dialog open through Cancel, and
    ''' a BW2DataException raised while setting the OK result is marked handled and passed to
    ''' OnDataException.
    ''' </summary>
    Protected Overrides Sub OnControlEvent(ByVal sender As Forms.Control, ByVal e As Forms.ControlEventArg)
      MyBase.OnControlEvent(sender, e)

      If sender.Name = "ButtonOK" AndAlso e.Name = "Click" Then
        'Validation
        Dim Cancel As Boolean = False
        OnValidateProperties(Cancel)

        If Not Cancel Then
          Try
            DialogResult = BusinessItem.BW2DialogResult.OK

          Catch exw As BW2DataException
            e.Handled = True
            OnDataException(exw, False)
          End Try
        End If
      End If

    End Sub

#End Region

#Region " Overridables "

    Protected Overridable Sub OnAddProperties()

    End Sub

    Protected Overridable Sub OnFillProperties()

    End Sub

    ''' <summary>
    ''' Overrides set Cancel to True to stop the dialog from closing with OK.
    ''' </summary>
    Protected Overridable Sub OnValidateProperties(ByRef Cancel As Boolean)

    End Sub

    Protected Overridable Sub OnLoadUserSettings()

    End Sub

    Protected Overridable Sub OnSaveUserSettings()

    End Sub

#End Region

  End Class

  ''' <summary>
  ''' Gathers a CSV file path, a format, and default dimension, personnel and check settings; each
  ''' one is remembered between sessions through UserSettings.
  ''' </summary>
  Public Class WizardBaublatt
    Inherits WizardBase

#Region "New"

    Public Sub New()
      MyBase.New()

    End Sub

#End Region

#Region "Overrides"

    Protected Overrides Sub OnAddProperties()
      MyBase.OnAddProperties()

      Dim BMProp As BusinessProperty

      ' OnValidateProperties also checks this value itself and points the user to the field when
      ' it is empty.
      BMProp = Properties.Add("Runtime_FilePath", BusinessProperty.BusinessPropertyDataTypeEnum.tString, True)
      BMProp.RequiresValue = True

      BMProp = Properties.Add("Runtime_FolderPath", BusinessProperty.BusinessPropertyDataTypeEnum.tString, True)

      ' The list values are the Format enum's integers (BB_2K = 0, BB_2E = 1). The first entry is
      ' preselected, and ListStrict limits the property to these entries.
      BMProp = Properties.Add("Runtime_FormatList", BusinessProperty.BusinessPropertyDataTypeEnum.tInteger, True)
      BMProp.RequiresValue = True

      Dim ListItems As New ListItems

      ListItems.Add(CInt(WizardBaublatt.Format.BB_2K), GetCaptionByKey("BB_2K"))
      ListItems.Add(CInt(WizardBaublatt.Format.BB_2E), GetCaptionByKey("BB_2E"))

      ListItems.Item(0).Selected = True

      BMProp.ListItems = ListItems

      BMProp.ListStrict = True

      ' The group ID properties for builder, planer and engineer share one browse GUID and one
      ' validation rule. The ProjectAccontType properties use a second browse GUID and have no
      ' rule.
      BMProp = Properties.Add("Runtime_Builder_Group1_Dimension_ID", BusinessProperty.BusinessPropertyDataTypeEnum.tID, True)
      BMProp.BrowseGUID = "bb649cc9-0a13-4a78-9b3d-f13a2aff8e5b"
      BMProp.UserValidationRuleSQL = GetIdentifierSqlWhere("bb649cc9-0a13-4a78-9b3d-f13a2aff8e5b", New String() {"995837f1-b13f-4010-aef1-85d6b56b8797"})

      BMProp = Properties.Add("Runtime_Builder_Group2_Dimension_ID", BusinessProperty.BusinessPropertyDataTypeEnum.tID, True)
      BMProp.BrowseGUID = "bb649cc9-0a13-4a78-9b3d-f13a2aff8e5b"
      BMProp.UserValidationRuleSQL = GetIdentifierSqlWhere("bb649cc9-0a13-4a78-9b3d-f13a2aff8e5b", New String() {"995837f1-b13f-4010-aef1-85d6b56b8797"})

      BMProp = Properties.Add("Runtime_Builder_ProjectAccontType_Dimension_ID", BusinessProperty.BusinessPropertyDataTypeEnum.tID, True)
      BMProp.BrowseGUID = "c60a3a5a-3e58-4abc-95ab-9f22fe8b8faf"

      BMProp = Properties.Add("Runtime_Planer_Group1_Dimension_ID", BusinessProperty.BusinessPropertyDataTypeEnum.tID, True)
      BMProp.BrowseGUID = "bb649cc9-0a13-4a78-9b3d-f13a2aff8e5b"
      BMProp.UserValidationRuleSQL = GetIdentifierSqlWhere("bb649cc9-0a13-4a78-9b3d-f13a2aff8e5b", New String() {"995837f1-b13f-4010-aef1-85d6b56b8797"})

      BMProp = Properties.Add("Runtime_Planer_Group2_Dimension_ID", BusinessProperty.BusinessPropertyDataTypeEnum.tID, True)
      BMProp.BrowseGUID = "bb649cc9-0a13-4a78-9b3d-f13a2aff8e5b"
      BMProp.UserValidationRuleSQL = GetIdentifierSqlWhere("bb649cc9-0a13-4a78-9b3d-f13a2aff8e5b", New String() {"995837f1-b13f-4010-aef1-85d6b56b8797"})

      BMProp = Properties.Add("Runtime_Planer_ProjectAccontType_Dimension_ID", BusinessProperty.BusinessPropertyDataTypeEnum.tID, True)
      BMProp.BrowseGUID = "c60a3a5a-3e58-4abc-95ab-9f22fe8b8faf"

      BMProp = Properties.Add("Runtime_Engineer_Group1_Dimension_ID", BusinessProperty.BusinessPropertyDataTypeEnum.tID, True)
      BMProp.BrowseGUID = "bb649cc9-0a13-4a78-9b3d-f13a2aff8e5b"
      BMProp.UserValidationRuleSQL = GetIdentifierSqlWhere("bb649cc9-0a13-4a78-9b3d-f13a2aff8e5b", New String() {"995837f1-b13f-4010-aef1-85d6b56b8797"})

      BMProp = Properties.Add("Runtime_Engineer_Group2_Dimension_ID", BusinessProperty.BusinessPropertyDataTypeEnum.tID, True)
      BMProp.BrowseGUID = "bb649cc9-0a13-4a78-9b3d-f13a2aff8e5b"
      BMProp.UserValidationRuleSQL = GetIdentifierSqlWhere("bb649cc9-0a13-4a78-9b3d-f13a2aff8e5b", New String() {"995837f1-b13f-4010-aef1-85d6b56b8797"})

      BMProp = Properties.Add("Runtime_Engineer_ProjectAccontType_Dimension_ID", BusinessProperty.BusinessPropertyDataTypeEnum.tID, True)
      BMProp.BrowseGUID = "c60a3a5a-3e58-4abc-95ab-9f22fe8b8faf"

      BMProp = Properties.Add("Runtime_Default_FirstContact_Dimension_ID", BusinessProperty.BusinessPropertyDataTypeEnum.tID, True)
      BMProp.BrowseGUID = "12187e99-1500-47f0-a7b2-82b425bcb075"

      ' Required. Validation rejects the value 0 here.
      BMProp = Properties.Add("Runtime_Default_Personnel_ID", BusinessProperty.BusinessPropertyDataTypeEnum.tID, True)
      BMProp.RequiresValue = True
      BMProp.BrowseGUID = "bf18e7d7-ffc0-4899-bb91-76b7411fdb6e"

      ' Follows the same list pattern as the format: the values are PersonnelToPostalCode
      ' integers, and Project (0) is preselected.
      BMProp = Properties.Add("Runtime_PersonnelToPostalCode", BusinessProperty.BusinessPropertyDataTypeEnum.tInteger, True)
      BMProp.RequiresValue = True

      ListItems = New ListItems()

      ListItems.Add(CInt(WizardBaublatt.PersonnelToPostalCode.Project), GetCaptionByKey("Project"))
      ListItems.Add(CInt(WizardBaublatt.PersonnelToPostalCode.Architect), GetCaptionByKey("Baublatt_Planer_Account_ID"))

      ListItems.Item(0).Selected = True

      BMProp.ListItems = ListItems

      BMProp.ListStrict = True

      ' The three check flags are not validated; in this class they are only loaded and saved with
      ' the user settings.
      BMProp = Properties.Add("Runtime_AddressCheck", BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean, True)
      BMProp = Properties.Add("Runtime_ContactCheck", BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean, True)


      BMProp = Properties.Add("Runtime_NotOverwriteAddresses", BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean, True)


    End Sub

    ''' <summary>
    ''' Runs the same format-dependent field setup as OnSyncUIState, using the format present at
    ''' layout time, for example a BB_2E loaded from the settings.
    ''' </summary>
    Protected Overrides Sub OnFillProperties()
      MyBase.OnFillProperties()

      CheckVisibility(Properties("Runtime_FormatList").Value)

    End Sub

    ''' <summary>
    ''' The checks run in a fixed order and stop at the first missing value, so each click reports
    ''' only one field. For example, with an empty file path and no personnel, only Runtime_FilePath
    ''' is reported.
    ''' </summary>
    Protected Overrides Sub OnValidateProperties(ByRef Cancel As Boolean)
      MyBase.OnValidateProperties(Cancel)

      Dim sField As String = ""

      ' File Path is required 
      If CStr(Properties("Runtime_FilePath").Value) = "" Then

        Cancel = True
        sField = "Runtime_FilePath"

        ' format is required 
      ElseIf CStr(Properties("Runtime_FormatList").Value) = "" Then

        Cancel = True
        sField = "Runtime_FormatList"

        ' Personnel
      ElseIf CLng(Properties("Runtime_Default_Personnel_ID").Value) = 0 Then

        Cancel = True
        sField = "Runtime_Default_Personnel_ID"

      ElseIf CStr(Properties("Runtime_PersonnelToPostalCode").Value) = "" Then

        Cancel = True
        sField = "Runtime_PersonnelToPostalCode"

      End If

      ' The balloon text is the DataMissing caption with its [{Caption}] placeholder replaced by
      ' the field's current caption. The control found is cast to ICaptionControl for this.
      If sField <> "" Then
        Dim c As Forms.Control = Properties(sField).FindControl()
        c.BalloonBox(Replace(GetCaptionByKey("DataMissing"), "[{Caption}]", CType(c, ICaptionControl).CurrentCaption), GetCaptionByKey("RequiresValue"), "msgbox1", Nothing, Nothing)
      End If

    End Sub

    ''' <summary>
    ''' A key is read only if it exists, so on a first run the defaults from OnAddProperties stay,
    ''' such as the preselected list entries. Keys differ from property names (BB_AuthorityID feeds
    ''' Runtime_Builder_Group1_Dimension_ID), so OnSaveUserSettings must use the same pairs.
    ''' </summary>
    Protected Overrides Sub OnLoadUserSettings()
      MyBase.OnLoadUserSettings()

      If UserSettings.KeyExists("BB_FolderPath") Then
        Properties("Runtime_FolderPath").Value = UserSettings.GetString("BB_FolderPath")
      End If

      If UserSettings.KeyExists("BB_FormatList") Then
        ' The stored integer is cast back to Format, mirroring the CInt used when saving.
        Properties("Runtime_FormatList").Value = CType(UserSettings.GetInteger("BB_FormatList"), Format)
      End If
      If UserSettings.KeyExists("BB_AuthorityID") Then
        Properties("Runtime_Builder_Group1_Dimension_ID").Value = UserSettings.GetLong("BB_AuthorityID")
      End If
      If UserSettings.KeyExists("BB_Authority2ID") Then
        Properties("Runtime_Builder_Group2_Dimension_ID").Value = UserSettings.GetLong("BB_Authority2ID")
      End If

      If UserSettings.KeyExists("BB_AuthorityAccountTypeID") Then
        Properties("Runtime_Builder_ProjectAccontType_Dimension_ID").Value = UserSettings.GetLong("BB_AuthorityAccountTypeID")
      End If

      If UserSettings.KeyExists("BB_ArchitectID") Then
        Properties("Runtime_Planer_Group1_Dimension_ID").Value = UserSettings.GetLong("BB_ArchitectID")
      End If
      If UserSettings.KeyExists("BB_Architect2ID") Then
        Properties("Runtime_Planer_Group2_Dimension_ID").Value = UserSettings.GetLong("BB_Architect2ID")
      End If

      If UserSettings.KeyExists("BB_ArchitectAccountTypeID") Then
        Properties("Runtime_Planer_ProjectAccontType_Dimension_ID").Value = UserSettings.GetLong("BB_ArchitectAccountTypeID")
      End If

      If UserSettings.KeyExists("BB_IngID") Then
        Properties("Runtime_Engineer_Group1_Dimension_ID").Value = UserSettings.GetLong("BB_IngID")
      End If
      If UserSettings.KeyExists("BB_Ing2ID") Then
        Properties("Runtime_Engineer_Group2_Dimension_ID").Value = UserSettings.GetLong("BB_Ing2ID")
      End If

      If UserSettings.KeyExists("BB_IngAccountTypeID") Then
        Properties("Runtime_Engineer_ProjectAccontType_Dimension_ID").Value = UserSettings.GetLong("BB_IngAccountTypeID")
      End If

      If UserSettings.KeyExists("BB_FirstContactID") Then
        Properties("Runtime_Default_FirstContact_Dimension_ID").Value = UserSettings.GetLong("BB_FirstContactID")
      End If

      If UserSettings.KeyExists("BB_DefaultPersonnelID") Then
        Properties("Runtime_Default_Personnel_ID").Value = UserSettings.GetLong("BB_DefaultPersonnelID")
      End If


      If UserSettings.KeyExists("BB_PersonnelToPostalCode") Then
        Properties("Runtime_PersonnelToPostalCode").Value = CType(UserSettings.GetInteger("BB_PersonnelToPostalCode"), PersonnelToPostalCode)
      End If

      If UserSettings.KeyExists("BB_ContactCheck") Then
        Properties("Runtime_ContactCheck").Value = UserSettings.GetBoolean("BB_ContactCheck")
      End If

      If UserSettings.KeyExists("BB_AddressCheck") Then
        Properties("Runtime_AddressCheck").Value = UserSettings.GetBoolean("BB_AddressCheck")
      End If

      If UserSettings.KeyExists("BB_NotOverwriteAddresses") Then
        Properties("Runtime_NotOverwriteAddresses").Value = UserSettings.GetBoolean("BB_NotOverwriteAddresses")
      End If

    End Sub

    ''' <summary>
    ''' Every key is written on each hide. Each value is converted to the type the loader reads
    ''' back: CLng for GetLong, CInt for GetInteger and CBool for GetBoolean.
    ''' </summary>
    Protected Overrides Sub OnSaveUserSettings()
      MyBase.OnSaveUserSettings()

      UserSettings.SetValue("BB_FolderPath", CStr(Properties("Runtime_FolderPath").Value))
      UserSettings.SetValue("BB_FormatList", CInt(Properties("Runtime_FormatList").Value))


      UserSettings.SetValue("BB_AuthorityID", CLng(Properties("Runtime_Builder_Group1_Dimension_ID").Value))
      UserSettings.SetValue("BB_Authority2ID", CLng(Properties("Runtime_Builder_Group2_Dimension_ID").Value))
      UserSettings.SetValue("BB_AuthorityAccountTypeID", CLng(Properties("Runtime_Builder_ProjectAccontType_Dimension_ID").Value))


      UserSettings.SetValue("BB_ArchitectID", CLng(Properties("Runtime_Planer_Group1_Dimension_ID").Value))
      UserSettings.SetValue("BB_Architect2ID", CLng(Properties("Runtime_Planer_Group2_Dimension_ID").Value))
      UserSettings.SetValue("BB_ArchitectAccountTypeID", CLng(Properties("Runtime_Planer_ProjectAccontType_Dimension_ID").Value))

      UserSettings.SetValue("BB_IngID", CLng(Properties("Runtime_Engineer_Group1_Dimension_ID").Value))
      UserSettings.SetValue("BB_Ing2ID", CLng(Properties("Runtime_Engineer_Group2_Dimension_ID").Value))
      UserSettings.SetValue("BB_IngAccountTypeID", CLng(Properties("Runtime_Engineer_ProjectAccontType_Dimension_ID").Value))

      UserSettings.SetValue("BB_FirstContactID", CLng(Properties("Runtime_Default_FirstContact_Dimension_ID").Value))
      UserSettings.SetValue("BB_DefaultPersonnelID", CLng(Properties("Runtime_Default_Personnel_ID").Value))

      UserSettings.SetValue("BB_PersonnelToPostalCode", CInt(Properties("Runtime_PersonnelToPostalCode").Value))

      UserSettings.SetValue("BB_ContactCheck", CBool(Properties("Runtime_ContactCheck").Value))
      UserSettings.SetValue("BB_AddressCheck", CBool(Properties("Runtime_AddressCheck").Value))
      UserSettings.SetValue("BB_NotOverwriteAddresses", CBool(Properties("Runtime_NotOverwriteAddresses").Value))

    End Sub

    ''' <summary>
    ''' Only a change of Runtime_FormatList updates the fields; a Nothing reason is ignored.
    ''' </summary>
    Protected Overrides Sub OnSyncUIState(ByVal reason As BusinessProperty)
      MyBase.OnSyncUIState(reason)
      If reason IsNot Nothing Then

        Select Case reason.Name

          Case "Runtime_FormatList"
            CheckVisibility(CInt(reason.Value))

        End Select
      End If

    End Sub

    ''' <summary>
    ''' The file dialog opens in the remembered folder and shows .csv files. Cancelling returns an
    ''' empty path and clears both the file and the folder properties. Otherwise the folder becomes
    ''' the chosen file's directory, which OnSaveUserSettings then stores as BB_FolderPath.
    ''' </summary>
    Protected Overrides Sub OnControlEvent(ByVal sender As Forms.Control, ByVal e As Forms.ControlEventArg)
      MyBase.OnControlEvent(sender, e)

      If e.Name = "Click" Then
        Select Case sender.Name
          Case "ButtonBrowseFile"
            Dim sFilePath As String = Tools.FileDialog.OpenFile(Properties("Runtime_FolderPath").Value, "Import Baublatt Files|*.csv")

            If sFilePath = "" Then
              Properties("Runtime_FilePath").Value = ""
              Properties("Runtime_FolderPath").Value = ""
            Else
              Dim fi As New IO.FileInfo(sFilePath)
              Properties("Runtime_FilePath").Value = sFilePath
              Properties("Runtime_FolderPath").Value = fi.DirectoryName
            End If

        End Select
      End If

    End Sub

    ''' <summary>
    ''' BB_2E clears the three Group2 ID properties and makes them read-only. Any other format, such
    ''' as BB_2K, leaves them editable and keeps their values. ReadOnlyField stays False in every
    ''' case, so the Group1 properties and Runtime_PersonnelToPostalCode are always set editable
    ''' here.
    ''' </summary>
    Private Sub CheckVisibility(ByVal Format As Format)
      Dim GroupsVisible As Boolean = False
      Dim ReadOnlyField As Boolean = False
      Dim BMProp As BusinessProperty

      Select Case Format

        Case Format.BB_2E
          GroupsVisible = True

      End Select

      Properties("Runtime_Builder_Group1_Dimension_ID").ReadOnly = ReadOnlyField
      Properties("Runtime_Planer_Group1_Dimension_ID").ReadOnly = ReadOnlyField
      Properties("Runtime_Engineer_Group1_Dimension_ID").ReadOnly = ReadOnlyField
      Properties("Runtime_PersonnelToPostalCode").ReadOnly = ReadOnlyField

      BMProp = Properties("Runtime_Builder_Group2_Dimension_ID")
      If GroupsVisible Then
        BMProp.ManagedValue = Nothing

      End If
      BMProp.ReadOnly = GroupsVisible

      BMProp = Properties("Runtime_Planer_Group2_Dimension_ID")
      If GroupsVisible Then
        BMProp.ManagedValue = Nothing

      End If
      BMProp.ReadOnly = GroupsVisible

      BMProp = Properties("Runtime_Engineer_Group2_Dimension_ID")
      If GroupsVisible Then
        BMProp.ManagedValue = Nothing

      End If
      BMProp.ReadOnly = GroupsVisible

    End Sub

#End Region


#Region "Enums"

    ''' <summary>
    ''' These integers are stored in the format list and in the BB_FormatList setting, so
    ''' renumbering them changes the meaning of saved settings.
    ''' </summary>
    Public Enum Format
      BB_2K = 0
      BB_2E = 1
    End Enum

    ''' <summary>
    ''' These integers are stored in the list and in the BB_PersonnelToPostalCode setting, so
    ''' renumbering them changes the meaning of saved settings.
    ''' </summary>
    Public Enum PersonnelToPostalCode
      Project = 0
      Architect = 1
    End Enum

#End Region

  End Class


End Namespace
