' Builds the settings screen for the BELLERO import. On creation it adds an info text, a
' remembered folder path and one property per import default: fixed read-only values first, then
' editable ones seeded from Configuration. The browse button picks an .mdb file and stores both
' its full path and its folder; the folder is restored from user settings on create and saved
' again on hide. ResetConfiguration copies every editable default back into Configuration.
' Handlers and ResetConfiguration look properties up by name, so OnCreate must have added them
' first.
Imports OblaTec.BW2Browser.Forms
Imports OblaTec.BW2Browser
Imports OblaTec.BW2Browser.SystemSolution
Imports OblaTec.BW2Browser.SystemSolutionContext
Imports OblaTec.BW2Browser.Tools

Namespace Interfaces.BELLERO

	''' <summary>
	''' Settings view for the BELLERO import. Each editable default is a property seeded from
	''' Configuration, and ResetConfiguration writes it back.
	''' </summary>
	Public Class ImportOverview
		Inherits Interfaces.ImportBase

		Friend m_pi As ProgressItem = Nothing
		Friend m_ImportsIndex As Integer = 0
		Friend m_ImportsCount As Integer = 0

		Public Sub New()
		End Sub

		Protected Overrides Sub OnCreate()
			MyBase.OnCreate()

			' A fixed multi-line checklist, in German, of setup steps and layout changes to make
			' before importing. It is built with vbCrLf and vbTab so it shows as indented lines.
			Properties.Add("Runtime_InfoText", BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tString, True).ManagedValue =
				"Einstellungen vor Import:" & vbCrLf & vbCrLf &
				"- Registry setzen 'RTF für Bemerkungen'" & vbCrLf & vbCrLf &
				"- Standard-Werte setzen " & vbCrLf &
				vbTab & "- 'OffertEntscheid': für SalesDocumentDenialReasons" & vbCrLf & vbCrLf &
				"- CustomDimension-Objekte aktivieren " & vbCrLf &
				vbTab & "- 'Projects List01': für ofafob-code" & vbCrLf &
				vbTab & "- 'SalesDocument List01': für ofafob-code" & vbCrLf &
				vbTab & "- 'SalesDocumentItem List01': für ofafob-code" & vbCrLf &
				vbTab & "- 'SalesDocumentItem List02': für oao1-code" & vbCrLf & vbCrLf &
				"Layouts-Anpassungen (zus. Felder):" & vbCrLf &
				"- Adresse" & vbCrLf &
				"- Kontakt" & vbCrLf &
				"- Projekt" & vbCrLf &
				"- Offerte/Anfrage Positionen " & vbCrLf

			' Holds only the folder of the chosen file. It is kept across sessions under the user
			' setting "BELLEROMigration_FolderPath".
			Properties.Add("Runtime_FolderPath", BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tString, True)

			' Runs before the user setting is read, so every default property exists by the time
			' the view shows. The browse handler writes DEFAULT_DATABASEPATH, which is created
			' here.
			InitConfiguration()

			' Without a stored key the folder property keeps whatever value it was created with,
			' and the file dialog opens at that start path.
			If UserSettings.KeyExists("BELLEROMigration_FolderPath") Then
				Properties("Runtime_FolderPath").Value = UserSettings.GetString("BELLEROMigration_FolderPath")
			End If
		End Sub

		Protected Overrides Sub OnHide()
			MyBase.OnHide()

			' Saves only the folder, never the full file path, so the next session's dialog starts
			' in the last used directory.
			UserSettings.SetValue("BELLEROMigration_FolderPath", CStr(Properties("Runtime_FolderPath").Value))
		End Sub

		Protected Overrides Sub OnControlEvent(ByVal sender As Forms.Control, ByVal e As Forms.ControlEventArg)
			MyBase.OnControlEvent(sender, e)

			If e.Name = "Click" Then
				' The chosen path feeds two properties. For example, picking C:\Data\bellero.mdb
				' sets DEFAULT_DATABASEPATH to that full path and Runtime_FolderPath to C:\Data
				' through FileInfo.DirectoryName.
				If sender.Name = "ButtonBrowseFile" Then
					Dim FilePath As String = FileDialog.OpenFile(CStr(Properties("Runtime_FolderPath").Value), "BELLERO Database Files|*.mdb")
					' An empty result is handled as no selection and clears both the database path
					' and the remembered folder. OnHide will then store the cleared folder.
					If FilePath = "" Then
						Properties("DEFAULT_DATABASEPATH").Value = ""
						Properties("Runtime_FolderPath").Value = ""
					Else
						Dim fi As New System.IO.FileInfo(FilePath)
						Properties("DEFAULT_DATABASEPATH").Value = FilePath
						Properties("Runtime_FolderPath").Value = fi.DirectoryName
					End If
				ElseIf sender.Name.StartsWith("ButtonDatabaseImport") Then
					Throw New NotImplementedException
				End If
			End If
		End Sub

		''' <summary>
		''' Creates a property of the given type and sets its browse source, value and read-only
		''' flag in one call. With the defaults it creates an editable string property with no
		''' browse source.
		''' </summary>
		Private Sub AddProperty(ByVal PropName As String, ByVal Value As Object, Optional ByVal DataType As BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum = BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tString, Optional ByVal BrowseGUID As String = "", Optional ByVal IsReadOnly As Boolean = False)
			Dim prop As BusinessObjects.BusinessProperty = Properties.Add(PropName, DataType, True)
			prop.BrowseGUID = BrowseGUID
			prop.ManagedValue = Value
			prop.ReadOnly = IsReadOnly
		End Sub

		Private Sub InitConfiguration()
			' These GUID defaults are fixed and read-only, and ResetConfiguration does not write
			' them back. Two of them start empty. All the icon entries share one browse source.
			AddProperty("DEFAULT_USERLANGUAGECODE_GUID", "431b21c4-54d1-4269-9a28-f3df54dfdbda", BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tGUID, "c52769b9-9271-41ca-b004-91271dd505c3", True)
			AddProperty("DEFAULT_INCOMINGAPPOINTMENT_ICON_GUID", "", BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tGUID, "531eb0ba-31bc-4f0b-9251-d139b34b23fa", True)
			AddProperty("DEFAULT_OUTGOINGPHONE_ICON_GUID", "d45912fe-a592-4614-8d9a-287ec4bb4f9a", BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tGUID, "531eb0ba-31bc-4f0b-9251-d139b34b23fa", True)
			AddProperty("DEFAULT_INCOMINGPHONE_ICON_GUID", "870d4e5b-22a4-4468-882b-060e7bf7d28a", BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tGUID, "531eb0ba-31bc-4f0b-9251-d139b34b23fa", True)
			AddProperty("DEFAULT_INCOMINGEMAIL_ICON_GUID", "e47fd727-44db-4a67-8178-af44fc32c7f3", BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tGUID, "531eb0ba-31bc-4f0b-9251-d139b34b23fa", True)
			AddProperty("DEFAULT_SENDEDEMAIL_ICON_GUID", "", BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tGUID, "531eb0ba-31bc-4f0b-9251-d139b34b23fa", True)

			' Single-letter codes for incoming item types. Like the GUIDs above they are read-only
			' and are not copied to Configuration.
			AddProperty("DEFAULT_INCOMING_PHONE_CODE", "T", , , True)
			AddProperty("DEFAULT_INCOMING_FAX_CODE", "F", , , True)
			AddProperty("DEFAULT_INCOMING_EMAIL_CODE", "E", , , True)
			AddProperty("DEFAULT_INCOMING_APPOINTMENT_CODE", "B", , , True)

			' From here on each property is seeded from the Configuration member of the same name
			' and has a matching assignment in ResetConfiguration.
			AddProperty("DEFAULT_DATABASEPATH", Configuration.DEFAULT_DATABASEPATH)
			' The integer is passed as a string, and ResetConfiguration turns it back with CInt.
			AddProperty("DEFAULT_ITEMCOUNTBEFOREEXECUTION", CStr(Configuration.DEFAULT_ITEMCOUNTBEFOREEXECUTION), BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tInteger)
			AddProperty("DEFAULT_LANGUAGE_CODE", Configuration.DEFAULT_LANGUAGE_CODE)
			AddProperty("DEFAULT_CURRENCY_GUID", Configuration.DEFAULT_CURRENCY_GUID, BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tGUID, "f868ae80-3f70-408a-84ed-080733bd1af5")
			AddProperty("DEFAULT_TAXCODE_GUID", Configuration.DEFAULT_TAXCODE_GUID, BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tGUID, "ac3696fc-f1f5-42bd-b91e-e0aa828060be")
			AddProperty("DEFAULT_UNIT_GUID", Configuration.DEFAULT_UNIT_GUID, BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tGUID, "21a18e26-5020-42ca-87f4-077388c1c702")
			' Both created-flag defaults use the same browse source, so they choose from the same
			' list.
			AddProperty("DEFAULT_ITEMCREATEDFLAG_GUID", Configuration.DEFAULT_ITEMCREATEDFLAG_GUID, BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tGUID, "9b69d85e-2c93-4d7c-896b-155cb3eeb9a8")
			AddProperty("DEFAULT_ADDITIONALITEMCREATEDFLAG_GUID", Configuration.DEFAULT_ADDITIONALITEMCREATEDFLAG_GUID, BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tGUID, "9b69d85e-2c93-4d7c-896b-155cb3eeb9a8")
			' Boolean.ToString gives "True" or "False", which CBool in ResetConfiguration reads
			' back.
			AddProperty("DEFAULT_FILLACCOUNTSTATEINDIMENSION", Configuration.DEFAULT_FILLACCOUNTSTATEINDIMENSION.ToString, BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean)
			AddProperty("DEFAULT_ACCOUNTRELATIONTYPE_COMPETITOR_CODE", Configuration.DEFAULT_ACCOUNTRELATIONTYPE_COMPETITOR_CODE)
			AddProperty("DEFAULT_ACCOUNTRELATIONTYPE_PERSONNEL_CODE", Configuration.DEFAULT_ACCOUNTRELATIONTYPE_PERSONNEL_CODE)
			AddProperty("DEFAULT_ACCOUNTRELATIONTYPE_HIERARCHY_CODE", Configuration.DEFAULT_ACCOUNTRELATIONTYPE_HIERARCHY_CODE)
			AddProperty("DEFAULT_ACCOUNTRELATIONTYPE_WHOLESALETRADER_CODE", Configuration.DEFAULT_ACCOUNTRELATIONTYPE_WHOLESALETRADER_CODE)
			AddProperty("DEFAULT_ACCOUNTARTICLERELATION_DISCOUNTTYPE_CODE", Configuration.DEFAULT_ACCOUNTARTICLERELATION_DISCOUNTTYPE_CODE)
			AddProperty("DEFAULT_BAUBLATT_MAINGROUPCODE_CRB", Configuration.DEFAULT_BAUBLATT_MAINGROUPCODE_CRB)
			AddProperty("DEFAULT_BAUBLATT_MAINGROUPCODE_BUILDINGEXTENSION", Configuration.DEFAULT_BAUBLATT_MAINGROUPCODE_BUILDINGEXTENSION)
			AddProperty("DEFAULT_ACCOUNT_MAINGROUPCODE_CD_PREFIX", Configuration.DEFAULT_ACCOUNT_MAINGROUPCODE_CD_PREFIX)
			AddProperty("DEFAULT_ACCOUNT_MAINGROUPCODE_KC", Configuration.DEFAULT_ACCOUNT_MAINGROUPCODE_KC)
			AddProperty("DEFAULT_CONTACT_MAINGROUPCODE_CD_PREFIX", Configuration.DEFAULT_CONTACT_MAINGROUPCODE_CD_PREFIX)
			AddProperty("DEFAULT_CONTACT_MAINGROUPCODE_DEPARTMENT", Configuration.DEFAULT_CONTACT_MAINGROUPCODE_DEPARTMENT)
			AddProperty("DEFAULT_CONTACT_MAINGROUPCODE_FUNCTION", Configuration.DEFAULT_CONTACT_MAINGROUPCODE_FUNCTION)
			AddProperty("DEFAULT_BAUBLATT_TEAMNAME", Configuration.DEFAULT_BAUBLATT_TEAMNAME)
			AddProperty("DEFAULT_BAUBLATT_CODE_PREFIX", Configuration.DEFAULT_BAUBLATT_CODE_PREFIX)
			AddProperty("DEFAULT_BAUBLATT_BUILDER_NUMBER_POSTFIX", Configuration.DEFAULT_BAUBLATT_BUILDER_NUMBER_POSTFIX)
			AddProperty("DEFAULT_BAUBLATT_PLANER_NUMBER_POSTFIX", Configuration.DEFAULT_BAUBLATT_PLANER_NUMBER_POSTFIX)
			AddProperty("DEFAULT_BAUBLATT_ENGINEER_NUMBER_POSTFIX", Configuration.DEFAULT_BAUBLATT_ENGINEER_NUMBER_POSTFIX)
			AddProperty("DEFAULT_VALIDATION_COUNTRY_CODES", Configuration.DEFAULT_VALIDATION_COUNTRY_CODES)
		End Sub

		''' <summary>
		''' Writes the properties back in a fixed order, casting each to its Configuration type. If
		''' a cast throws, the earlier fields have already been written and the later ones keep
		''' their old values.
		''' </summary>
		Private Sub ResetConfiguration()
			Configuration.DEFAULT_DATABASEPATH = CStr(Properties("DEFAULT_DATABASEPATH").Value)
			' CInt throws on text that is not numeric and rounds fractions; for example, 2.5
			' becomes 2 under banker's rounding.
			Configuration.DEFAULT_ITEMCOUNTBEFOREEXECUTION = CInt(Properties("DEFAULT_ITEMCOUNTBEFOREEXECUTION").Value)
			Configuration.DEFAULT_LANGUAGE_CODE = CStr(Properties("DEFAULT_LANGUAGE_CODE").Value)
			Configuration.DEFAULT_CURRENCY_GUID = CStr(Properties("DEFAULT_CURRENCY_GUID").Value)
			Configuration.DEFAULT_TAXCODE_GUID = CStr(Properties("DEFAULT_TAXCODE_GUID").Value)
			Configuration.DEFAULT_UNIT_GUID = CStr(Properties("DEFAULT_UNIT_GUID").Value)
			Configuration.DEFAULT_ITEMCREATEDFLAG_GUID = CStr(Properties("DEFAULT_ITEMCREATEDFLAG_GUID").Value)
			Configuration.DEFAULT_ADDITIONALITEMCREATEDFLAG_GUID = CStr(Properties("DEFAULT_ADDITIONALITEMCREATEDFLAG_GUID").Value)
			Configuration.DEFAULT_FILLACCOUNTSTATEINDIMENSION = CBool(Properties("DEFAULT_FILLACCOUNTSTATEINDIMENSION").Value)
			Configuration.DEFAULT_ACCOUNTRELATIONTYPE_COMPETITOR_CODE = CStr(Properties("DEFAULT_ACCOUNTRELATIONTYPE_COMPETITOR_CODE").Value)
			Configuration.DEFAULT_ACCOUNTRELATIONTYPE_PERSONNEL_CODE = CStr(Properties("DEFAULT_ACCOUNTRELATIONTYPE_PERSONNEL_CODE").Value)
			Configuration.DEFAULT_ACCOUNTRELATIONTYPE_HIERARCHY_CODE = CStr(Properties("DEFAULT_ACCOUNTRELATIONTYPE_HIERARCHY_CODE").Value)
			Configuration.DEFAULT_ACCOUNTRELATIONTYPE_WHOLESALETRADER_CODE = CStr(Properties("DEFAULT_ACCOUNTRELATIONTYPE_WHOLESALETRADER_CODE").Value)
			Configuration.DEFAULT_ACCOUNTARTICLERELATION_DISCOUNTTYPE_CODE = CStr(Properties("DEFAULT_ACCOUNTARTICLERELATION_DISCOUNTTYPE_CODE").Value)
			Configuration.DEFAULT_ACCOUNT_MAINGROUPCODE_CD_PREFIX = CStr(Properties("DEFAULT_ACCOUNT_MAINGROUPCODE_CD_PREFIX").Value)
			Configuration.DEFAULT_ACCOUNT_MAINGROUPCODE_KC = CStr(Properties("DEFAULT_ACCOUNT_MAINGROUPCODE_KC").Value)
			Configuration.DEFAULT_CONTACT_MAINGROUPCODE_CD_PREFIX = CStr(Properties("DEFAULT_CONTACT_MAINGROUPCODE_CD_PREFIX").Value)
			Configuration.DEFAULT_CONTACT_MAINGROUPCODE_DEPARTMENT = CStr(Properties("DEFAULT_CONTACT_MAINGROUPCODE_DEPARTMENT").Value)
			Configuration.DEFAULT_CONTACT_MAINGROUPCODE_FUNCTION = CStr(Properties("DEFAULT_CONTACT_MAINGROUPCODE_FUNCTION").Value)
			Configuration.DEFAULT_BAUBLATT_CODE_PREFIX = CStr(Properties("DEFAULT_BAUBLATT_CODE_PREFIX").Value)
			Configuration.DEFAULT_BAUBLATT_BUILDER_NUMBER_POSTFIX = CStr(Properties("DEFAULT_BAUBLATT_BUILDER_NUMBER_POSTFIX").Value)
			Configuration.DEFAULT_BAUBLATT_PLANER_NUMBER_POSTFIX = CStr(Properties("DEFAULT_BAUBLATT_PLANER_NUMBER_POSTFIX").Value)
			Configuration.DEFAULT_BAUBLATT_ENGINEER_NUMBER_POSTFIX = CStr(Properties("DEFAULT_BAUBLATT_ENGINEER_NUMBER_POSTFIX").Value)
			Configuration.DEFAULT_BAUBLATT_TEAMNAME = CStr(Properties("DEFAULT_BAUBLATT_TEAMNAME").Value)
			Configuration.DEFAULT_BAUBLATT_MAINGROUPCODE_CRB = CStr(Properties("DEFAULT_BAUBLATT_MAINGROUPCODE_CRB").Value)
			Configuration.DEFAULT_BAUBLATT_MAINGROUPCODE_BUILDINGEXTENSION = CStr(Properties("DEFAULT_BAUBLATT_MAINGROUPCODE_BUILDINGEXTENSION").Value)
			Configuration.DEFAULT_VALIDATION_COUNTRY_CODES = CStr(Properties("DEFAULT_VALIDATION_COUNTRY_CODES").Value)
		End Sub

	End Class

End Namespace
