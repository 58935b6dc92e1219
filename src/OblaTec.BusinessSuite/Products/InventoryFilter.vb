' Collects the company, site, warehouse and date range that inventory work filters by, and
' remembers the choices per user. InventoryFilter defines the shared properties and keeps the
' warehouse consistent with the chosen company and site. It also clamps dates to the SQL Server
' datetime range and loads and saves user settings. InventoryPriceCalculationFilter adds a start
' date, checks the input on btnOk, saves the settings and can hide the warehouse input. Callers
' read the results through the typed read-only properties.
Imports OblaTec.BW2Browser
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Tools
Imports OblaTec.BW2Browser.Infos
Imports OblaTec.BW2Browser.Forms
Imports System.Runtime.InteropServices


Namespace Products

Public MustInherit Class InventoryFilter
    Inherits BusinessSuiteBase

    ''' <summary>
    ''' Each getter reads the live property value, so it reflects the latest edit, loaded setting or
    ''' default.
    ''' </summary>
    Public ReadOnly Property CompanyId() As Long
        Get
            Return Properties("Runtime_Company_ID").Value
        End Get
    End Property

    Public ReadOnly Property CompanySiteId() As Long
        Get
            Return Properties("Runtime_CompanySite_ID").Value
        End Get
    End Property

    Public ReadOnly Property WarehouseId() As Long
        Get
            Return Properties("Runtime_Warehouse_ID").Value
        End Get
    End Property

    Public ReadOnly Property EndDate() As DateTime
        Get
            Return Properties("Runtime_EndDate").Value
        End Get
    End Property

    Protected Overrides Sub OnCreate()
        MyBase.OnCreate()
        Dim bp As BusinessProperty
        bp = Properties.Add("Runtime_Company_ID", BusinessProperty.BusinessPropertyDataTypeEnum.tID)
        bp.BrowseGUID = "73282322-ad0b-4ad0-a08c-4af49deee133"
        ' Only companies where the user holds the Warehouses role, as expressed by the SQL
        ' template, can be chosen.
        bp.UserValidationRuleSQL = "[{SQLTemplate.Company.WhereAllowROLE(ROLE=Warehouses)}]"
        bp.RequiresValue = True

        bp = Properties.Add("Runtime_CompanySite_ID", BusinessProperty.BusinessPropertyDataTypeEnum.tID)
        bp.BrowseGUID = "148873ea-e563-40ef-9ebd-f682f95f00f3"
        ' A company of 0 drops the company filter, but the role check still applies to the site's
        ' own company.
        bp.UserValidationRuleSQL = "(CompanySite_Company_ID = [{Runtime_Company_ID}] OR [{Runtime_Company_ID}] = 0) AND EXISTS (SELECT 1 FROM terpCompanies WHERE [{SQLTemplate.Company.WhereAllowROLE(ROLE=Warehouses)}] AND CompanySite_Company_ID = Company_ID)"

        bp = Properties.Add("Runtime_Warehouse_ID", BusinessProperty.BusinessPropertyDataTypeEnum.tID)
        bp.BrowseGUID = "447013a0-736b-4726-b1c9-d9bd7a97e1fa"
        ' Warehouses are filtered by the chosen site when one is set, and always by role
        ' permission on the warehouse's own company.
        bp.UserValidationRuleSQL = "(Warehouse_CompanySite_ID = [{Runtime_CompanySite_ID}] OR [{Runtime_CompanySite_ID}] = 0) AND EXISTS (SELECT 1 FROM terpCompanies WHERE [{SQLTemplate.Company.WhereAllowROLE(ROLE=Warehouses)}] AND Warehouse_Company_ID = Company_ID)"

        bp = Properties.Add("Runtime_EndDate", BusinessProperty.BusinessPropertyDataTypeEnum.tDate)
        ' The end date defaults to the current moment, including the time of day.
        bp.Value = DateTime.Now
        bp.RequiresValue = True

        LoadUserSettings()
    End Sub

    Protected Overrides Sub OnPropertyValidate( _
    ByVal sender As OblaTec.BW2Browser.BusinessObjects.BusinessProperty, _
    ByRef NewValue As Object, _
    ByRef cancel As Boolean)
        MyBase.OnPropertyValidate(sender, NewValue, cancel)

        If cancel Then
            Return
        End If

        If sender.Name = "Runtime_EndDate" Then
            ' This runs only when the base validation did not cancel. NewValue is passed by
            ' reference, so a clamped date replaces the user's input.
            CheckIfDateAcceptedBySql(NewValue)
        End If
    End Sub

    Protected Overrides Sub OnPropertyChanged(ByVal sender As OblaTec.BW2Browser.BusinessObjects.BusinessProperty, ByVal OldValue As Object)
        MyBase.OnPropertyChanged(sender, OldValue)

        Select Case sender.Name
            Case "Runtime_Warehouse_ID"
                If CLng(sender.Value) = 0 Then
                    Return
                End If

                ' Choosing a warehouse moves the site to that warehouse's site, while clearing the
                ' warehouse to 0 leaves the site as it is.
                Dim warehouseCompanySiteId As Long = GetItemIDByCache(CLng(sender.Value), "[{Warehouse_CompanySite_ID}]")
                Properties("Runtime_CompanySite_ID").Value = warehouseCompanySiteId

            ' If the site assignment above raises this handler again, the warehouse's own site
            ' matches and the warehouse is kept.
            Case "Runtime_Company_ID", "Runtime_CompanySite_ID"
                Dim currentWarehouseId As Long = CLng(Properties("Runtime_Warehouse_ID").Value)
                If currentWarehouseId <> 0 Then
                    Dim relatedId As Long = 0
                    If sender.Name.Equals("Runtime_Company_ID") Then
                        relatedId = GetItemIDByCache(currentWarehouseId, "[{Warehouse_Company_ID}]")
                    Else
                        relatedId = GetItemIDByCache(currentWarehouseId, "[{Warehouse_CompanySite_ID}]")
                    End If
                    ' A warehouse that does not belong to the new company or site is cleared.
                    ' Example: warehouse 7 sits at site 3; changing the site to 4 gives relatedId
                    ' 3, which differs from 4, so the warehouse becomes 0.
                    If relatedId <> CLng(sender.Value) Then
                        Properties("Runtime_Warehouse_ID").Value = 0
                    End If
                End If
        End Select
    End Sub

    Protected Overridable Sub LoadUserSettings()
        Try
            Dim CompanyHasChanged As Boolean = False
            Dim CompanySiteHasChanged As Boolean = False

            ' The warehouse is restored first, so a company or site set afterwards may clear it
            ' through OnPropertyChanged when they no longer match.
            If UserSettings.KeyExists("Runtime_Warehouse_ID") Then Properties("Runtime_Warehouse_ID").Value = UserSettings.GetLong("Runtime_Warehouse_ID")

            Dim defaultRoleName As String = "Warehouse"

            ' Values from the company selector take priority over saved settings, but only where
            ' the user holds the Warehouse role.
            If KnowledgeDesktopUtils.CurrentCompanySelectorCache.Instance.Enabled Then
                With KnowledgeDesktopUtils.CurrentCompanySelectorCache.Instance
                    Dim companyID As Integer = .CurrentUserCompany
                    Dim companySiteID As Integer = .CurrentUserCompanySite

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

            ' Saved settings fill only the fields the selector did not set, and a missing key
            ' leaves the value from OnCreate.
            If Not CompanyHasChanged AndAlso UserSettings.KeyExists("Runtime_Company_ID") Then Properties("Runtime_Company_ID").Value = UserSettings.GetLong("Runtime_Company_ID")
            If Not CompanySiteHasChanged AndAlso UserSettings.KeyExists("Runtime_CompanySite_ID") Then Properties("Runtime_CompanySite_ID").Value = UserSettings.GetLong("Runtime_CompanySite_ID")

        Catch ex As Exception
            ' Errors are logged, and the dialog continues with whatever values were already
            ' applied.
            Portal.Trace.Log(ex, "Failed to load user setting for a dialog")
        End Try
    End Sub

    Protected Overridable Sub SaveUserSettings()
        Try
            ' An unset value converts to an empty string and removes the saved key, so the next
            ' load does not restore an old ID.
            If CStr(Properties("Runtime_Company_ID").Value) <> "" Then
                UserSettings.SetValue("Runtime_Company_ID", CLng(Properties("Runtime_Company_ID").Value))
            Else
                UserSettings.RemoveValue("Runtime_Company_ID")
            End If

            If CStr(Properties("Runtime_CompanySite_ID").Value) <> "" Then
                UserSettings.SetValue("Runtime_CompanySite_ID", CLng(Properties("Runtime_CompanySite_ID").Value))
            Else
                UserSettings.RemoveValue("Runtime_CompanySite_ID")
            End If

            If CStr(Properties("Runtime_Warehouse_ID").Value) <> "" Then
                UserSettings.SetValue("Runtime_Warehouse_ID", CLng(Properties("Runtime_Warehouse_ID").Value))
            Else
                UserSettings.RemoveValue("Runtime_Warehouse_ID")
            End If


        Catch ex As Exception
            Portal.Trace.Log(ex, "Faile to save user setting for a dialog")
        End Try
    End Sub

    ''' <summary>
    ''' Dates earlier than SqlDateTime.MinValue, which is 1 January 1753, are raised to that
    ''' minimum, and later dates pass unchanged. Example: 0001-01-01 becomes 1753-01-01.
    ''' </summary>
    Protected Sub CheckIfDateAcceptedBySql(ByRef NewValue As Object)
        Dim dt As Date = CDate(NewValue)
        If dt < SqlTypes.SqlDateTime.MinValue.Value Then
            NewValue = SqlTypes.SqlDateTime.MinValue.Value
        End If
    End Sub
End Class

''' <summary>
''' A filter dialog for inventory price calculations that adds a start date and checks the whole
''' input before closing with OK.
''' </summary>
Public Class InventoryPriceCalculationFilter
    Inherits InventoryFilter

    Public Const BusinessObjectGuid As String = "da061d6e-42b8-4a43-bf7f-a24592fb2b3e"

    ''' <summary>
    ''' Returns the date the stock should be valculated from
    ''' </summary>
    Public ReadOnly Property StartDate() As DateTime
        Get
            Return Properties("Runtime_StartDate").Value
        End Get
    End Property

    ''' <summary>
    ''' This flag is read only in OnLayout, so HideWarehouseControl must be called before layout for
    ''' it to take effect.
    ''' </summary>
    Private hideWarehouse As Boolean = False
    Public Sub HideWarehouseControl()
        hideWarehouse = True
    End Sub

    Protected Overrides Sub OnCreate()
        MyBase.OnCreate()
        Dim myProp As BusinessProperty = Properties.Add("Runtime_StartDate", BusinessProperty.BusinessPropertyDataTypeEnum.tDate)
        ' The start date defaults to 1 January of the current year, so together with the end date
        ' at now the range covers the year to date.
        myProp.Value = New DateTime(DateTime.Now.Year, 1, 1)
        myProp.RequiresValue = True
    End Sub

    Protected Overrides Sub OnPropertyValidate(ByVal sender As BusinessProperty, ByRef NewValue As Object, ByRef cancel As Boolean)
        MyBase.OnPropertyValidate(sender, NewValue, cancel)

        If cancel Then
            Return
        End If

        If sender.Name = "Runtime_StartDate" Then
            CheckIfDateAcceptedBySql(NewValue)
        End If
    End Sub

    Protected Overrides Sub OnControlEvent(ByVal sender As BW2Browser.Forms.Control, ByVal e As BW2Browser.Forms.ControlEventArg)

        MyBase.OnControlEvent(sender, e)

        If e.Name = "Click" Then
            Select Case sender.Name
                Case "btnOk"

                    ' The checks run in this order: company set, both dates set, end not before
                    ' start. The first one that fails shows its message and keeps the dialog open.
                    If CLng(Properties("Runtime_Company_ID").Value) = 0 Then
                        MsgBox("ErrorEnterCompany", "Prime", MessageBoxStyle.Information, MessageBoxButtonStyle.OKOnly, Nothing, "")
                        Return
                    End If

                    ' Comparing with Nothing tests for the default Date value, which means no date
                    ' was entered.
                    If CDate(Properties("Runtime_EndDate").Value) = Nothing Or CDate(Properties("Runtime_StartDate").Value) = Nothing Then
                        MsgBox("Inventory.StartEndDatesRequired", "Prime", MessageBoxStyle.Information, MessageBoxButtonStyle.OKOnly, Nothing, "")
                        Return
                    End If

                    If CType(Properties("Runtime_EndDate").Value, DateTime) < CDate(Properties("Runtime_StartDate").Value) Then
                        MsgBox("ValidationRule_Activity_DateStartDateEnd", "Prime", MessageBoxStyle.Information, MessageBoxButtonStyle.OKOnly, Nothing, "")
                        Return
                    End If

                    ' Settings are saved only after all checks have passed.
                    SaveUserSettings()
                    Me.DialogResult = BusinessObjects.BusinessItem.BW2DialogResult.OK
            End Select
        End If
    End Sub

    Protected Overrides Sub OnLayout()
        MyBase.OnLayout()
        If hideWarehouse AndAlso Not Me.Host Is Nothing Then
            Dim warehouseContr As BW2Browser.Forms.Control = Host.Control("InputWarehouseID")
            If Not warehouseContr Is Nothing Then
                warehouseContr.Visible = False
            End If
        End If

        ' On every layout, the selector's company and site overwrite the current values when the
        ' user holds the Warehouse role for both. If either permission is missing, both values
        ' stay as they are.
        If KnowledgeDesktopUtils.CurrentCompanySelectorCache.Instance.Enabled Then
            With KnowledgeDesktopUtils.CurrentCompanySelectorCache.Instance
                Dim companyID As Integer = .CurrentUserCompany
                Dim companySiteID As Integer = .CurrentUserCompanySite

                If .DoesUserHaveCompanyPermission(companyID, "Warehouse") And .DoesUserHaveCompanySitePermission(companySiteID, "Warehouse") Then
                    Properties("Runtime_Company_ID").Value = companyID
                    Properties("Runtime_CompanySite_ID").Value = companySiteID
                End If
            End With
        End If
    End Sub

End Class

End Namespace
