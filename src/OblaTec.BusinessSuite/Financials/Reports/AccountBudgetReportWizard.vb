' Defines the filter fields of a budget report wizard: a date range, five ID filters that each
' open a browse picked by a fixed GUID, and four boolean category filters. Every field is added
' when the item is created, after the base creation has run.
Imports OblaTec.BW2Browser.BusinessObjects

Namespace Financials.Reports
	Public Class AccountBudgetReportWizard
		Inherits WizardBase

		''' <summary>
		''' Properties are added in OnCreate rather than in an AddProperties override. No
		''' user-settings load or save is overridden here, so this class does not carry these values
		''' from one run to the next.
		''' </summary>
		Protected Overrides Sub OnCreate()
			MyBase.OnCreate()

			' Both dates start without a value; no default range is set.
			MyBase.Properties.Add("Filter_DateFrom", BusinessProperty.BusinessPropertyDataTypeEnum.tDate, True)
			MyBase.Properties.Add("Filter_DateTo", BusinessProperty.BusinessPropertyDataTypeEnum.tDate, True)
			MyBase.Properties.Add("Filter_CostUnit_ID", BusinessProperty.BusinessPropertyDataTypeEnum.tInteger, True).BrowseGUID = "538dabd9-d0fb-4d49-89b1-f0b3a3fe3fae"
			MyBase.Properties.Add("Filter_BusinessUnit_Dimension_ID", BusinessProperty.BusinessPropertyDataTypeEnum.tInteger, True).BrowseGUID = "2d049165-e6de-4f51-8c24-a9b3d80b887d"
			MyBase.Properties.Add("Filter_ProfitCenter_Dimension_ID", BusinessProperty.BusinessPropertyDataTypeEnum.tInteger, True).BrowseGUID = "986a0bd4-0141-41b0-b0d7-321aecd96a3f"
			MyBase.Properties.Add("Filter_Project_ID", BusinessProperty.BusinessPropertyDataTypeEnum.tInteger, True).BrowseGUID = "37fb636f-8d25-44f6-ac07-ca80c335963e"
			MyBase.Properties.Add("Filter_Personnel_ID", BusinessProperty.BusinessPropertyDataTypeEnum.tInteger, True).BrowseGUID = "bf18e7d7-ffc0-4899-bb91-76b7411fdb6e"
			' Only the four boolean filters get an initial value, True each. Every other field
			' here starts empty.
			MyBase.Properties.Add("Runtime_FinancialAccountBudget_Filter_Active", BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean, True).Value = True
			MyBase.Properties.Add("Runtime_FinancialAccountBudget_Filter_Passive", BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean, True).Value = True
			MyBase.Properties.Add("Runtime_FinancialAccountBudget_Filter_Income", BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean, True).Value = True
			MyBase.Properties.Add("Runtime_FinancialAccountBudget_Filter_Expense", BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean, True).Value = True
		End Sub
	End Class
End Namespace
