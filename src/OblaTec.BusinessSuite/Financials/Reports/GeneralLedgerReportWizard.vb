' Lets the user pick the general ledger sort order. The order is held in a required integer
' property limited to two listed values, kept in user settings between runs, and read back as the
' Sorting enum.
Imports OblaTec.BW2Browser.BusinessObjects

Namespace Financials.Reports
	Public Class GeneralLedgerReportWizard
		Inherits WizardBase

		Public Enum Sorting As Integer
			ByDate = 0
			ByNumber = 1
		End Enum

		Public ReadOnly Property SortBy As GeneralLedgerReportWizard.Sorting
			Get
				Return CType(Me.Properties("Runtime_Sorting").Value, GeneralLedgerReportWizard.Sorting)
			End Get
		End Property

		Protected Overrides Sub AddProperties()
			MyBase.AddProperties()

			Dim Prop As BusinessProperty

			Prop = Me.Properties.Add("Runtime_Sorting", BusinessProperty.BusinessPropertyDataTypeEnum.tInteger, True)
			Prop.RequiresValue = True

			Dim Values As New OblaTec.BW2Browser.Tools.ListItems(True)
			' The list keys are the enum's integer values, 0 and 1, so SortBy can cast the stored
			' integer straight back to Sorting.
			Values.Add(CInt(GeneralLedgerReportWizard.Sorting.ByDate), Portal.Translation.GetFieldCurrentCaption("Date"))
			Values.Add(CInt(GeneralLedgerReportWizard.Sorting.ByNumber), Portal.Translation.GetFieldCurrentCaption("*_Number"))

			Prop.ListItems = Values
			Prop.ListStrict = True
		End Sub

		Protected Overrides Sub LoadUserSettings()
			MyBase.LoadUserSettings()

			' Defaults to ByDate (0) when no setting exists, while a stored 1 comes back as
			' ByNumber. Unlike the other wizards here, this one always assigns the property on
			' load.
			Dim SortBy As Integer = GeneralLedgerReportWizard.Sorting.ByDate

			If UserSettings.KeyExists("Runtime_Sorting") Then
				SortBy = UserSettings.GetInteger("Runtime_Sorting")
			End If

			Me.Properties("Runtime_Sorting").Value = SortBy
		End Sub

		Protected Overrides Sub SaveUserSettings()
			MyBase.SaveUserSettings()

			' An empty value is skipped, so the stored order stays as it was.
			If Not Me.Properties("Runtime_Sorting").IsEmpty Then
				UserSettings.SetValue("Runtime_Sorting", CType(Me.Properties("Runtime_Sorting").Value, Integer))
			End If
		End Sub
	End Class
End Namespace
