' Serves several open-items reports. The report to run comes from Runtime_ReportGUID, which also
' decides whether the run belongs to the debtor or the creditor side. Changing that GUID narrows
' the company browse to companies allowed for that role. It then picks a default company: the
' selector's current company if permitted, otherwise the saved company for that side. It also
' enables the payment-date limit only for reports that support it. OK runs the chosen report, and
' hiding saves the company under the side's own settings key.
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Forms
Imports OblaTec.BW2Browser.Infos
Imports OblaTec.BusinessSuite.Reports
Imports OblaTec.BusinessSuite.KnowledgeDesktopUtils
Imports Nortavex.Business.Constants

Namespace Financials
	''' <summary>
	''' A custom dialog for the open items reports
	''' </summary>
	Public Class OpenItemsReportDialog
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


			Dim pDate = Properties.Add("Runtime_DatePer", BusinessProperty.BusinessPropertyDataTypeEnum.tDate, True, PropertyInfo.ContentType.ctNormal, 0)
			pDate.RequiresValue = True
			pDate.MustNotSave = False
			' The as-of date is required and defaults to today.
			pDate.Value = Date.Today

			Dim pPaymentDate = Properties.Add("Runtime_DatePaymentPer", BusinessProperty.BusinessPropertyDataTypeEnum.tDate, True, PropertyInfo.ContentType.ctNormal, 0)
			' The payment-date limit is optional and starts empty, so leaving it blank applies no
			' payment-date cutoff in the dialog.
			pPaymentDate.RequiresValue = false
			pPaymentDate.Value = Nothing

			Dim pReportGUID = Properties.Add("Runtime_ReportGUID", BusinessProperty.BusinessPropertyDataTypeEnum.tString, True, PropertyInfo.ContentType.ctNormal, 0)
			pReportGUID.RequiresValue = True
			pReportGUID.MustNotSave = False
		End Sub

        ''' <summary>
        ''' Compares case-insensitively against two fixed GUIDs and the debtor account statement
        ''' GUID. Any other value, including an unset one, is treated as a creditor report.
        ''' </summary>
        Private ReadOnly Property IsDebtorReport As Boolean
            Get
                Dim reportId As String = Properties("Runtime_ReportGUID").Value
                Return String.Compare(reportId, "6b11fef0-5a14-4de6-9f12-e629c8c1b4e5", True) = 0 OrElse
                    String.Compare(reportId, "5f915788-c769-45f3-80c8-f154df5603ff", True) = 0 OrElse
                    String.Compare(reportId, Finance.Reports.DebtorAccountStatement.Guid, True) = 0
            End Get
        End Property

        ''' <summary>
        ''' True for exactly two GUIDs. The first is also a debtor report; the second is not in the
        ''' debtor list, so it is handled on the creditor side.
        ''' </summary>
        Private ReadOnly Property CanLimitByPaymentDate As Boolean
            Get
                Dim reportId As String = Properties("Runtime_ReportGUID").Value
                Return String.Compare(reportId, "6b11fef0-5a14-4de6-9f12-e629c8c1b4e5", True) = 0 OrElse
                String.Compare(reportId, "94b34754-debf-414c-a4b9-0d12dc25c352", True) = 0
            End Get
        End Property

		Protected Overrides Sub OnPropertyChanged(sender As BusinessProperty, OldValue As Object)
            MyBase.OnPropertyChanged(sender, OldValue)
            If sender.Name = "Runtime_ReportGUID" Then
                Try
                    Dim accountingKey As String
                    If IsDebtorReport Then
                        accountingKey = "Debtors"
                    Else
                        accountingKey = "Creditors"
                    End If

                    ' Restricts which company IDs the property accepts, using a platform SQL
                    ' template parameterised with the role. Switching between debtor and creditor
                    ' reports therefore changes the valid companies.
                    Properties("Runtime_Company_ID").UserValidationRuleSQL = "[{SQLTemplate.Company.WhereAllowROLE(ROLE=" & accountingKey & ")}]"

                    Dim companyLoaded As Boolean = False
                    If CurrentCompanySelectorCache.Instance.Enabled Then
                        Dim currentCompanyID As Integer = CurrentCompanySelectorCache.Instance.CurrentUserCompany
                        If CurrentCompanySelectorCache.Instance.DoesUserHaveCompanyPermission(currentCompanyID, accountingKey) Then
                            Properties("Runtime_Company_ID").Value = currentCompanyID
                            ' As on creation, the value is read back so that only an accepted
                            ' assignment suppresses the saved-setting fallback.
                            companyLoaded = CLng(Properties("Runtime_Company_ID").Value) = currentCompanyID
                        End If
                    End If

                    ' Each side keeps its own remembered company, so moving from a debtor report
                    ' to a creditor report loads a different saved ID.
                    If Not companyLoaded Then
                        If IsDebtorReport Then
                            Properties("Runtime_Company_ID").Value = UserSettings.GetLong("Runtime_DebtorCompany_ID")
                        Else
                            Properties("Runtime_Company_ID").Value = UserSettings.GetLong("Runtime_CreditorCompany_ID")
                        End If
                    End If
                                        
                    ' Re-evaluated on every GUID change, so the field unlocks and relocks as the
                    ' user switches reports.
                    Properties("Runtime_DatePaymentPer").ReadOnly = Not CanLimitByPaymentDate
                Catch ex As Exception
                    ' An exception before the read-only toggle leaves the payment-date field in
                    ' its previous state.
                    Portal.Trace.Log(ex, "Failed to load user settings")
                End Try
            End If
		End Sub

		''' <summary>
		''' Buttonevents and call of report engine
		''' </summary>
		Protected Overrides Sub OnControlEvent(sender As OblaTec.BW2Browser.Forms.Control, e As OblaTec.BW2Browser.Forms.ControlEventArg)
			MyBase.OnControlEvent(sender, e)
			If e.Name = "Click" Then
				If sender.Name = "ButtonOK" Then
					Try
						CheckDataComplete()
						DialogResult = BW2DialogResult.OK
						' The report engine receives the GUID chosen in the dialog, not a fixed
						' one.
						Using reportEngine As New ReportEngine(Me, CStr(Properties("Runtime_ReportGUID").Value))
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
			' The side is decided from the GUID current at hide time, so the company is stored
			' under the key of the last selected report.
			If IsDebtorReport Then
				UserSettings.SetValue("Runtime_DebtorCompany_ID", CLng(Properties("Runtime_Company_ID").Value))
			Else
				UserSettings.SetValue("Runtime_CreditorCompany_ID", CLng(Properties("Runtime_Company_ID").Value))
			End If
		End Sub

	End Class

End Namespace
