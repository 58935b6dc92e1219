' Provides a small dialog where the user picks a company, one of its sites and a warehouse at that
' site. OnCreate defines the three required ID properties, whose validation rules filter each
' choice by the one above it. It then fills company and site from the current company selector
' when the user holds the Warehouse role there, and otherwise falls back to the user's personnel
' record. Clicking btnOk closes the dialog with an OK result.
Imports OblaTec.BW2Browser
Imports OblaTec.BW2Browser.Infos
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Forms
Imports OblaTec.BW2Browser.Tools


Namespace Products
Public Class DefaultWarehouseDialog
    Inherits BusinessSuiteBase

    Protected Overrides Sub OnCreate()
        MyBase.OnCreate()
        Dim bp As BusinessProperty
        bp = Properties.Add("Runtime_Warehouse_ID", BusinessProperty.BusinessPropertyDataTypeEnum.tID)
        bp.BrowseGUID = "447013a0-736b-4726-b1c9-d9bd7a97e1fa"
        ' The placeholder is filled from the site property, so only warehouses of the chosen site
        ' are accepted.
        bp.UserValidationRuleSQL = "Warehouse_CompanySite_ID = [{Runtime_CompanySite_ID}]"
        bp.RequiresValue = True

        bp = Properties.Add("Runtime_Company_ID", BusinessProperty.BusinessPropertyDataTypeEnum.tID)
        bp.BrowseGUID = "73282322-ad0b-4ad0-a08c-4af49deee133"
        bp.RequiresValue = True

        bp = Properties.Add("Runtime_CompanySite_ID", BusinessProperty.BusinessPropertyDataTypeEnum.tID)
        bp.BrowseGUID = "148873ea-e563-40ef-9ebd-f682f95f00f3"
        bp.UserValidationRuleSQL = "CompanySite_Company_ID = [{Runtime_Company_ID}]"
        bp.RequiresValue = True

        ' Defaults are loaded only after all three properties exist, because LoadUserSettings
        ' writes to them by name.
        LoadUserSettings()
    End Sub

    Private Sub LoadUserSettings()
        Try
            Dim CompanyHasChanged As Boolean = False
            Dim CompanySiteHasChanged As Boolean = False
            Dim defaultRoleName As String = "Warehouse"

            If KnowledgeDesktopUtils.CurrentCompanySelectorCache.Instance.Enabled Then
                With KnowledgeDesktopUtils.CurrentCompanySelectorCache.Instance
                    Dim companyID As Integer = .CurrentUserCompany
                    Dim companySiteID As Integer = .CurrentUserCompanySite

                    ' The selector's company is used only when the user has a Warehouse permission
                    ' there; otherwise the flag stays False and the personnel fallback below
                    ' applies.
                    If .DoesUserHaveCompanyPermission(companyID, defaultRoleName) Then
                        Properties("Runtime_Company_ID").Value = companyID
                        CompanyHasChanged = CLng(Properties("Runtime_Company_ID").Value) = companyID
                    End If

                    If .DoesUserHaveCompanySitePermission(companySiteID, defaultRoleName) Then
                        Properties("Runtime_CompanySite_ID").Value = companySiteID
                        CompanySiteHasChanged = CLng(Properties("Runtime_CompanySite_ID").Value) = companySiteID
                    End If

                End With
            End If

            ' The two fallbacks run independently, so a site from the selector can pair with a
            ' company taken from the personnel record.
            If Not CompanyHasChanged Then Properties("Runtime_Company_ID").Value = CLng(Portal.User.GetPropertyValue("Personnel_Company_ID"))
            If Not CompanySiteHasChanged Then Properties("Runtime_CompanySite_ID").Value = CLng(Portal.User.GetPropertyValue("Personnel_CompanySite_ID"))

        Catch ex As Exception
            ' Failures are logged and swallowed, keeping any values already set, so the dialog
            ' still opens.
            Portal.Trace.Log(ex, "Faile to load user setting for a dialog")
        End Try
    End Sub

    Protected Overrides Sub OnControlEvent(ByVal sender As OblaTec.BW2Browser.Forms.Control, ByVal e As OblaTec.BW2Browser.Forms.ControlEventArg)
        MyBase.OnControlEvent(sender, e)

        If e.Name = "Click" Then
            If sender.Name = "btnOk" Then
                Me.DialogResult = BusinessItem.BW2DialogResult.OK
            End If
        End If
    End Sub
End Class
End Namespace
