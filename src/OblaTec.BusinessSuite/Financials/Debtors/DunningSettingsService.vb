' Loads every dunning setting by sending five queries to the portal at once and assembling the
' rows into DunningSettings objects. Result tables are read by position: settings, levels with
' their texts, level fees, per-setting amount thresholds, and per-company accounting data. Child
' rows are grouped into lookups keyed by their parent id. Fees are attached to levels before
' levels, thresholds and accounting records are attached to their settings.
Imports OblaTec.BW2Browser.Tools
Imports Nortavex.Business.Finance.Dunning
Imports Nortavex.BW2Client.Extensions

Namespace Financials.Debtors

	Public Class DunningSettingsService
		Implements IDunningSettingsService

        Private Shared ReadOnly ts As New TraceSource("Business.Financials.Dunning")

        Private ReadOnly Property Portal As OblaTec.BW2Browser.Portal

        ''' <summary>
        ''' The portal is kept for the later database round trip in GetDunningSettings.
        ''' </summary>
        Public Sub New(portal As OblaTec.BW2Browser.Portal)
            _Portal = portal

        End Sub

        Public Function GetDunningSettings() As IEnumerable(Of DunningSettings) Implements IDunningSettingsService.GetDunningSettings

            ' The position of each query fixes the result index read below, so reordering them
            ' would mismatch tables and columns. The join matches Description_ID to
            ' SalesReminder_ID, so each level's texts share the level's id.
            Dim queries As String() = {"SELECT Dunning_ID, Dunning_FinancialAccount_ID, Dunning_TaxCode_ID, Dunning_NeverDun
FROM terpDunnings",
    "SELECT SalesReminder_ID, SalesReminder_Dunning_ID, SalesReminder_Days, SalesReminder_Order
, terpDescriptions.*
FROM terpSalesReminders
JOIN terpDescriptions ON Description_ID = SalesReminder_ID",
    "SELECT SalesReminderFee_SalesReminder_ID, SalesReminderFee_Amount, SalesReminderFee_Currency_ID
FROM terpSalesRemindersFees",
    "SELECT DunningAmount_Dunning_ID, DunningAmount_Currency_ID, DunningAmount_Amount
FROM terpDunningsAmounts",
    "SELECT DunningCompany_Dunning_ID, DunningCompany_Company_ID, DunningCompany_FinancialAccount_ID, DunningCompany_Taxcode_ID
FROM terpDunningsCompanies"
                               }

            Dim results = Portal.GetTables(queries)

            ' ToList makes sure the levels, thresholds and accounting data are added to the same
            ' objects that are finally returned. With a lazy query, each enumeration would build
            ' fresh, empty settings.
            Dim settings = DataTableProviderHelper.GetTableRows(results(0)).Select(Function(r) New DunningSettings(CLng(r.Item("Dunning_ID")), CBool(r.Item("Dunning_NeverDun")), CLng(r.Item("Dunning_FinancialAccount_ID")), CLng(r.Item("Dunning_TaxCode_ID")))).ToList

            Dim levels = DataTableProviderHelper.GetTableRows(results(1)).Select(Function(r)
                                                             Dim level As New DunningLevel(CLng(r.Item("SalesReminder_ID")), CInt(r.Item("SalesReminder_Order")), CInt(r.Item("SalesReminder_Days")))

                                                             ' Description columns are numbered with two digits,
                                                             ' so index 3 reads Description_Description03. Empty
                                                             ' slots are skipped and keep their index unassigned.
                                                             For index = 1 To 10
                                                                 Dim text As String = CStr(r.Item("Description_Description" & index.ToString("00")))
                                                                 If Not String.IsNullOrEmpty(text) Then
                                                                     level.AddText(index, text)
                                                                 End If
                                                             Next

                                                             ' Each level is paired with its owning setting id so
                                                             ' the lookup can group levels per setting.
                                                             Return New With {.DunnningId = CLng(r.Item("SalesReminder_Dunning_ID")), .DunningLevel = level}

                                                         End Function).ToLookup(Function(x) x.DunnningId, Function(x) x.DunningLevel)

            ' Keyed by level id, so a level can carry several fees, for example one per currency.
            Dim fees = DataTableProviderHelper.GetTableRows(results(2)).Select(Function(r) New With {.LevelId = CLng(r.Item("SalesReminderFee_SalesReminder_ID")), .Amount = CDec(r.Item("SalesReminderFee_Amount")), .CurrencyId = CLng(r.Item("SalesReminderFee_Currency_ID"))}).
                ToLookup(Function(x) x.LevelId, Function(x) New Nortavex.Business.CurrencyAmount(x.Amount, x.CurrencyId))

            Dim tresholds = DataTableProviderHelper.GetTableRows(results(3)).Select(Function(r) New With {.SettingId = CLng(r.Item("DunningAmount_Dunning_ID")), .Amount = CDec(r.Item("DunningAmount_Amount")), .CurrencyId = CLng(r.Item("DunningAmount_Currency_ID"))}).
                ToLookup(Function(x) x.SettingId, Function(x) New Nortavex.Business.CurrencyAmount(x.Amount, x.CurrencyId))

            ' One setting can have accounting records for several companies, each with its own
            ' account and tax code.
            Dim accounting = DataTableProviderHelper.GetTableRows(results(4)).Select(Function(r) New With {.SettingId = CLng(r.Item("DunningCompany_Dunning_ID")), .CompanyId = CLng(r.Item("DunningCompany_Company_ID")), .FinancialAccountId = CLng(r.Item("DunningCompany_FinancialAccount_ID")), .TaxcodId = CLng(r.Item("DunningCompany_Taxcode_ID"))}).
               ToLookup(Function(x) x.SettingId, Function(x) New DunningAccountingInformation(x.CompanyId, x.FinancialAccountId, x.TaxcodId))

            ' Fees are attached here, before the settings loop, so every level is complete when it
            ' is handed to its setting. A lookup returns an empty sequence for a missing key, so a
            ' level without fees is simply left without any.
            For Each lg In levels
                For Each l In lg
                    For Each f In fees(l.Id)
                        l.AddFee(f)
                    Next
                Next
            Next

            ' Settings with no levels, thresholds or accounting rows get empty lookup groups and
            ' are still returned.
            For Each settingItem In settings
                For Each ll In levels(settingItem.Id)
                    settingItem.AddLevel(ll)
                Next

                For Each tt In tresholds(settingItem.Id)
                    settingItem.AddThreshold(tt)
                Next

                For Each ac In accounting(settingItem.Id)
                    settingItem.AddAccountingInformation(ac)
                Next
            Next

            Return settings

        End Function

	End Class

End Namespace
