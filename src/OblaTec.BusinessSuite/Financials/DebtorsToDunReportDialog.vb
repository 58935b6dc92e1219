' Collects a company and a due-since day count for one fixed report, then runs that report through
' the report engine when OK is clicked. On creation the company defaults to the user's current
' company if the company selector is enabled and grants the "Debtors" permission. Otherwise it
' falls back to the company saved in user settings. Hiding the dialog writes the chosen company
' back, so the next opening starts from it.
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Forms
Imports OblaTec.BW2Browser.Infos
Imports OblaTec.BusinessSuite.Reports
Imports OblaTec.BusinessSuite.KnowledgeDesktopUtils

Namespace Financials
	''' <summary>
	''' A custom dialog for the report "Debtors to remind"
	''' </summary>
	Public Class DebtorsToDunReportDialog
		Inherits BusinessSuiteBase

		''' <summary>
		''' Add properties
		''' </summary>
		Protected Overrides Sub OnCreate()
			MyBase.OnCreate()
			Dim pCmp = Properties.Add("Runtime_Company_ID", BusinessProperty.BusinessPropertyDataTypeEnum.tID, True, PropertyInfo.ContentType.ctNormal, 0)
			pCmp.BrowseGUID = "73282322-ad0b-4ad0-a08c-4af49deee133"
			pCmp.RequiresValue = True
			pCmp.MustNotSave = False
			' The day count is required and starts at 0.
			Dim pDayx = Properties.Add("Runtime_DueSinceDays", BusinessProperty.BusinessPropertyDataTypeEnum.tInteger, True, PropertyInfo.ContentType.ctNormal, 0)
			pDayx.RequiresValue = True
			pDayx.MustNotSave = False
			pDayx.Value = 0

			Try
				Dim companyLoaded As Boolean = False
				If CurrentCompanySelectorCache.Instance.Enabled Then
					Dim currentCompanyID As Integer = CurrentCompanySelectorCache.Instance.CurrentUserCompany
					If CurrentCompanySelectorCache.Instance.DoesUserHaveCompanyPermission(currentCompanyID, "Debtors") Then
						Properties("Runtime_Company_ID").Value = currentCompanyID
						' The value is read back rather than assumed; only a match skips the
						' stored-setting fallback below.
						companyLoaded = CLng(Properties("Runtime_Company_ID").Value) = currentCompanyID
					End If
				End If

				If Not companyLoaded AndAlso UserSettings.KeyExists("Runtime_Company_ID") Then
					Properties("Runtime_Company_ID").Value = UserSettings.GetLong("Runtime_Company_ID")
				End If
			Catch ex As Exception
				' Cache or settings failures are logged and swallowed, so the dialog still opens
				' with whatever defaults were already set.
				Portal.Trace.Log(ex, "Failed to load user setting")
			End Try
		End Sub

		''' <summary>
		''' Buttonevents and call of report engine
		''' </summary>
		Protected Overrides Sub OnControlEvent(sender As OblaTec.BW2Browser.Forms.Control, e As OblaTec.BW2Browser.Forms.ControlEventArg)
			MyBase.OnControlEvent(sender, e)
			If e.Name = "Click" Then
				If sender.Name = "ButtonOK" Then
					Try
						' If this throws a BW2DataException, DialogResult is not set and no report
						' runs. The exception is marked handled and passed to OnDataException
						' instead.
						CheckDataComplete()
						DialogResult = BW2DialogResult.OK
						Using reportEngine As New ReportEngine(Me, "37701c62-a3c9-4d14-b6b0-5644c0662807")
							reportEngine.ShowReport()
						End Using
					Catch ex As OblaTec.BW2Browser.BusinessObjects.BW2DataException
						e.Handled = True
						OnDataException(ex, False)
					End Try
				End If
			End If
		End Sub

		Protected Overrides Sub OnHide()
			MyBase.OnHide()
			' Runs on every hide, including cancel, so the last selected company is always
			' remembered.
			UserSettings.SetValue("Runtime_Company_ID", CLng(Properties("Runtime_Company_ID").Value))
		End Sub

	End Class

End Namespace
