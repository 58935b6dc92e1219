' Two wizards each add a VAT accounting selection (a row of terpFinancialTransfers) that belongs
' to the wizard's company; WizardVATForm also adds a tax code chart selection. AddProperties
' defines the properties with validation rules bound to Runtime_Company_ID. LoadUserSettings
' restores the last choice only if it still fits the current company, and SaveUserSettings stores
' choices that are not empty. OnPropertyChanged clears the choices whenever the company changes,
' so a selection never outlives the company it was made for.
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Infos
Imports Nortavex.Business

Namespace Financials.Reports
    ''' <summary>
    ''' Wizard with one required VAT accounting selection that must belong to the chosen company.
    ''' </summary>
    Public Class WizardVATAccounting
        Inherits WizardBase

        Public Sub New()
            MyBase.New
        End Sub

        Protected Overrides Sub AddProperties()
            MyBase.AddProperties()
            Dim p As BusinessProperty
            ' The validation rule ties a valid record to the wizard's Runtime_Company_ID through
            ' FinancialTransfer_Company_ID.
            p = Properties.Add("Runtime_VATAccounting_ID", BusinessProperty.BusinessPropertyDataTypeEnum.tID, True, PropertyInfo.ContentType.ctNormal, 0)
            p.BrowseGUID = "d5b8e2c5-bd4b-4551-9d70-15b9e986cb28"
            p.UserValidationRuleSQL = "FinancialTransfer_Company_ID=[{Runtime_Company_ID}]"
            p.RequiresValue = True
            p.MustNotSave = False
        End Sub

        Protected Overrides Sub LoadUserSettings()
            ' The base load runs first, so the company check below compares against whatever
            ' Runtime_Company_ID holds after it.
            MyBase.LoadUserSettings()
            ' A saved ID is restored only when its record's company equals the current one; for
            ' example, a saved ID 42 whose record belongs to company 7 is ignored while company 3
            ' is selected, and the property stays empty.
            If UserSettings.KeyExists("Runtime_VATAccounting_ID") Then
                Dim vatAccountingId As Long = UserSettings.GetLong("Runtime_VATAccounting_ID")
                If CLng(Properties("Runtime_Company_ID").Value) = CLng(Portal.GetSQLValue("SELECT FinancialTransfer_Company_ID FROM terpFinancialTransfers WHERE FinancialTransfer_ID=" & vatAccountingId)) Then
                    Properties("Runtime_VATAccounting_ID").Value = vatAccountingId
                End If
            End If
        End Sub

        Protected Overrides Sub SaveUserSettings()
            MyBase.SaveUserSettings()
            ' Empty selections are not written, so a previously saved ID stays in the settings
            ' untouched.
            If Properties("Runtime_VATAccounting_ID").IsEmpty = False Then
                UserSettings.SetValue("Runtime_VATAccounting_ID", CType(Properties("Runtime_VATAccounting_ID").Value, Long))
            End If
        End Sub

        Protected Overrides Sub OnPropertyChanged(ByVal sender As BusinessProperty, ByVal OldValue As Object)
            MyBase.OnPropertyChanged(sender, OldValue)
            Select Case sender.Name
                ' Changing the company empties the selection, since a record of the old company
                ' would no longer satisfy the company validation rule.
                Case "Runtime_Company_ID"
                    Properties("Runtime_VATAccounting_ID").Value = Nothing
            End Select
        End Sub
    End Class
    ''' <summary>
    ''' Same VAT accounting selection as WizardVATAccounting, plus a tax code chart that may be
    ''' company-specific or shared by all companies.
    ''' </summary>
    Public Class WizardVATForm
        Inherits WizardBase

        Public Sub New()
            MyBase.New
        End Sub

        Protected Overrides Sub AddProperties()
            MyBase.AddProperties()
            Dim p As BusinessProperty
            p = Properties.Add("Runtime_VATAccounting_ID", BusinessProperty.BusinessPropertyDataTypeEnum.tID, True, PropertyInfo.ContentType.ctNormal, 0)
            p.BrowseGUID = "d5b8e2c5-bd4b-4551-9d70-15b9e986cb28"
            p.UserValidationRuleSQL = "FinancialTransfer_Company_ID=[{Runtime_Company_ID}]"
            p.RequiresValue = True
            p.MustNotSave = False
            ' Added only when no property of that name exists yet, so an existing definition is
            ' left as it is.
            If Properties.Exists("Runtime_TaxcodeChart_ID") = False Then
                Dim p2 As BusinessProperty = Properties.Add("Runtime_TaxcodeChart_ID", BusinessProperty.BusinessPropertyDataTypeEnum.tID, True, PropertyInfo.ContentType.ctNormal, 0)
                p2.BrowseGUID = "4d471cd5-b9f0-47db-b534-22cd5226affb"
                ' Charts with no company pass the rule for every company.
                p2.UserValidationRuleSQL = "TaxcodeChart_Company_ID=[{Runtime_Company_ID}] OR TaxcodeChart_Company_ID IS NULL"
                p2.RequiresValue = True
                p2.MustNotSave = False
            End If
        End Sub

        Protected Overrides Sub LoadUserSettings()
            MyBase.LoadUserSettings()
            If UserSettings.KeyExists("Runtime_VATAccounting_ID") Then
                Dim vatAccountingId As Long = UserSettings.GetLong("Runtime_VATAccounting_ID")
                If CLng(Properties("Runtime_Company_ID").Value) = CLng(Portal.GetSQLValue("SELECT FinancialTransfer_Company_ID FROM terpFinancialTransfers WHERE FinancialTransfer_ID=" & vatAccountingId)) Then
                    Properties("Runtime_VATAccounting_ID").Value = vatAccountingId
                End If
            End If
            If UserSettings.KeyExists("Runtime_TaxcodeChart_ID") Then
                Dim taxcodeChartId As Long = UserSettings.GetLong("Runtime_TaxcodeChart_ID")
                ' The stored chart is restored only when its company matches the current one or it has no company.
                ' A stored chart that no longer exists gives no row (Nothing); a shared chart's null company reads as DBNull or 0.
                Dim chartCompanyId As Object = Portal.GetSQLValue("SELECT TaxcodeChart_Company_ID FROM terpTaxcodesCharts WHERE TaxcodeChart_ID=" & taxcodeChartId)
                ' Example: stored chart 5 with a NULL company is restored for any company; with
                ' company 7 it is restored only while company 7 is selected.
                If chartCompanyId IsNot Nothing AndAlso (IsDBNull(chartCompanyId) OrElse CLng(chartCompanyId) = 0 OrElse CLng(Properties("Runtime_Company_ID").Value) = CLng(chartCompanyId)) Then
                    Properties("Runtime_TaxcodeChart_ID").Value = taxcodeChartId
                End If
            End If
        End Sub

        Protected Overrides Sub SaveUserSettings()
            MyBase.SaveUserSettings()
            If Properties("Runtime_VATAccounting_ID").IsEmpty = False Then
                UserSettings.SetValue("Runtime_VATAccounting_ID", CType(Properties("Runtime_VATAccounting_ID").Value, Long))
            End If
            ' Each selection is saved on its own, so one can be stored while the other is empty.
            If Properties("Runtime_TaxcodeChart_ID").IsEmpty = False Then
                UserSettings.SetValue("Runtime_TaxcodeChart_ID", CType(Properties("Runtime_TaxcodeChart_ID").Value, Long))
            End If
        End Sub

        Protected Overrides Sub OnPropertyChanged(ByVal sender As BusinessProperty, ByVal OldValue As Object)
            MyBase.OnPropertyChanged(sender, OldValue)
            Select Case sender.Name
                Case "Runtime_Company_ID"
                    ' Both are cleared, including a shared chart that would still pass its rule
                    ' for the new company.
                    Properties("Runtime_VATAccounting_ID").Value = Nothing
                    Properties("Runtime_TaxcodeChart_ID").Value = Nothing
            End Select
        End Sub
    End Class
End Namespace
