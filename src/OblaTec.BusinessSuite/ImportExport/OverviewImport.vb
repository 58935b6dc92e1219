' Drives an import overview screen where a user picks an import option, starts an import per
' record type with a button, and then clears the "requires activation" flag on imported rows from
' grid menus. OnCreate registers one activation menu per grid and a runtime import-option
' property; OnLayout places each menu on its grid's toolbar and sets the initial button states.
' OnControlEvent builds an importer for the clicked button and passes it the current option.
' OnSyncUIState re-enables buttons whenever that option changes. OnMenuItemClick routes each
' activation menu to a batched UPDATE that runs in one database script.
Imports OblaTec.BW2Browser
Imports OblaTec.BW2Browser.Forms
Imports OblaTec.BusinessSuite.ImportExport.FromExcel
Imports OblaTec.BW2Browser.Extensions
Imports OblaTec.BusinessSuite.Extensions


Namespace ImportExport
    Public Class OverviewImport
        Inherits BusinessSuiteBase
        '*************************************************************************************************************
        Protected Overrides Sub OnCreate()
            MyBase.OnCreate()
            ' Each key registered here is looked up again by the same string in OnLayout
            ' (Menus(key)) and matched in OnMenuItemClick, so a key must be renamed in all three
            ' places together.
            Menus.Add("ActivateAccounts", "ActivateSelectedAccounts", "true", "")
            Menus.Add("ActivateContacts", "ActivateSelectedContacts", "true", "")
            Menus.Add("ActivatePersonnels", "ActivateSelectedPersonnels", "true", "")
            Menus.Add("ActivatePersonnelsContacts", "ActivateSelectedPersonnelsContacts", "true", "")
            Menus.Add("ActivateProducts", "ActivateSelectedProducts", "true", "")
            Menus.Add("ActivateProductVariants", "ActivateSelectedProductVariants", "true", "")
            Menus.Add("ActivateProjects", "ActivateSelectedProjects", "true", "")
            Menus.Add("ActivateProjectsTasks", "ActivateSelectedProjectsTasks", "true", "")
            Menus.Add("ActivateActivities", "ActivateSelectedActivities", "true", "")
            Menus.Add("ActivateWarehousePositions", "ActivateSelectedWarehousePositions", "true", "")
            Menus.Add("ActivateFinancialAccount", "ActivateSelectedFinancialAccount", "true", "")
            Menus.Add("ActivateContracts", "ActivateSelectedContracts", "true", "")

            ' The list items are filled from ImportBase.ImportOptionEnum, so the option property
            ' below offers exactly the enum's members as choices.
            Dim ListItems As New OblaTec.BW2Browser.Tools.ListItems(True)
            ListItems.AddEnum(New ImportBase.ImportOptionEnum, Nothing)

            ' Runtime_ImportOption holds the selected import option; OnLayout, OnControlEvent and
            ' OnSyncUIState all read it by this name, and changing it raises OnSyncUIState with
            ' this property as the reason.
            Dim BusProp As OblaTec.BW2Browser.BusinessObjects.BusinessProperty = Properties.Add("Runtime_ImportOption", CType(0, OblaTec.BW2Browser.BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum), True, CType(0, OblaTec.BW2Browser.Infos.PropertyInfo.ContentType), 0)
            BusProp.ListItems = ListItems
            ' Starting at 0 gives the option a defined value before OnLayout casts it to
            ' ImportOptionEnum and applies it to the buttons.
            BusProp.Value = 0

        End Sub
        '*************************************************************************************************************
        Protected Overrides Sub OnLayout()
            MyBase.OnLayout()

            Try
                ' Button states are applied here once at layout time; after that only
                ' OnSyncUIState updates them.
                Dim ImportOption As ImportBase.ImportOptionEnum = Properties("Runtime_ImportOption").Value
                EnableImportButtons(ImportOption)

                Dim MenuCell As Integer
                ' Each grid gets a new toolbar cell and then the activation menu registered in
                ' OnCreate with the matching key; the grid names used here are the same ones
                ' OnMenuItemClick uses to find the grid to act on.
                Dim TG1 As BW2Browser.Controls.TreeGrid = Host.Control("TGAccounts")
                MenuCell = TG1.ToolBar.AddCell(True)
                TG1.ToolBar.Add(Menus("ActivateAccounts"), True, MenuCell)

                Dim TG2 As BW2Browser.Controls.TreeGrid = Host.Control("TGContacts")
                MenuCell = TG2.ToolBar.AddCell(True)
                TG2.ToolBar.Add(Menus("ActivateContacts"), True, MenuCell)

                Dim TG3 As BW2Browser.Controls.TreeGrid = Host.Control("TGPersonnels")
                MenuCell = TG3.ToolBar.AddCell(True)
                TG3.ToolBar.Add(Menus("ActivatePersonnels"), True, MenuCell)

                Dim TG3bis As BW2Browser.Controls.TreeGrid = Host.Control("TGPersonnelsContacts")
                MenuCell = TG3bis.ToolBar.AddCell(True)
                TG3bis.ToolBar.Add(Menus("ActivatePersonnelsContacts"), True, MenuCell)

                Dim TG4 As BW2Browser.Controls.TreeGrid = Host.Control("TGProducts")
                MenuCell = TG4.ToolBar.AddCell(True)
                TG4.ToolBar.Add(Menus("ActivateProducts"), True, MenuCell)

                Dim TG5 As BW2Browser.Controls.TreeGrid = Host.Control("TGProductVariants")
                MenuCell = TG5.ToolBar.AddCell(True)
                TG5.ToolBar.Add(Menus("ActivateProductVariants"), True, MenuCell)

                Dim TG6 As BW2Browser.Controls.TreeGrid = Host.Control("TGProjects")
                MenuCell = TG6.ToolBar.AddCell(True)
                TG6.ToolBar.Add(Menus("ActivateProjects"), True, MenuCell)

                Dim TG7 As BW2Browser.Controls.TreeGrid = Host.Control("TGProjectsTasks")
                MenuCell = TG7.ToolBar.AddCell(True)
                TG7.ToolBar.Add(Menus("ActivateProjectsTasks"), True, MenuCell)

                Dim TG8 As BW2Browser.Controls.TreeGrid = Host.Control("TGActivities")
                MenuCell = TG8.ToolBar.AddCell(True)
                TG8.ToolBar.Add(Menus("ActivateActivities"), True, MenuCell)

                Dim TG9 As BW2Browser.Controls.TreeGrid = Host.Control("TGWarehousePositions")
                MenuCell = TG9.ToolBar.AddCell(True)
                TG9.ToolBar.Add(Menus("ActivateWarehousePositions"), True, MenuCell)

                Dim TG10 As BW2Browser.Controls.TreeGrid = Host.Control("TGFinancialAccount")
                MenuCell = TG10.ToolBar.AddCell(True)
                TG10.ToolBar.Add(Menus("ActivateFinancialAccount"), True, MenuCell)

                Dim TG11 As BW2Browser.Controls.TreeGrid = Host.Control("TGContracts")
                MenuCell = TG11.ToolBar.AddCell(True)
                TG11.ToolBar.Add(Menus("ActivateContracts"), True, MenuCell)

            Catch ex As Exception
            End Try
        End Sub
        '*************************************************************************************************************
        Protected Overrides Sub OnMenuItemClick(Key As String, button As MouseButtons)
            MyBase.OnMenuItemClick(Key, button)

            ' Every grid except contracts uses ActivateGeneral with its table and flag column;
            ' contracts go to ActivateContracts because both the document headers and their items
            ' must be cleared.
            Select Case Key
                Case "ActivateAccounts"
                    ActivateGeneral(Host.Control("TGAccounts"), "terpAccounts", "Account_ImportRequiresActivation")
                Case "ActivateContacts"
                    ActivateGeneral(Host.Control("TGContacts"), "terpAccountsContacts", "AccountContact_ImportRequiresActivation")
                Case "ActivatePersonnels"
                    ActivateGeneral(Host.Control("TGPersonnels"), "terpPersonnels", "Personnel_ImportRequiresActivation")
                Case "ActivatePersonnelsContacts"
                    ActivateGeneral(Host.Control("TGPersonnelsContacts"), "terpPersonnelsContacts", "PersonnelContact_ImportRequiresActivation")
                Case "ActivateProducts"
                    ActivateGeneral(Host.Control("TGProducts"), "terpProducts", "Product_ImportRequiresActivation")
                Case "ActivateProductVariants"
                    ' The table name here is terpProductsVariants while the grid and menu say
                    ' ProductVariants; the SQL uses the table name exactly as written.
                    ActivateGeneral(Host.Control("TGProductVariants"), "terpProductsVariants", "ProductVariant_ImportRequiresActivation")
                Case "ActivateProjects"
                    ActivateGeneral(Host.Control("TGProjects"), "terpProjects", "Project_ImportRequiresActivation")
                Case "ActivateProjectsTasks"
                    ActivateGeneral(Host.Control("TGProjectsTasks"), "terpProjectsTasks", "ProjectTask_ImportRequiresActivation")
                Case "ActivateActivities"
                    ActivateGeneral(Host.Control("TGActivities"), "terpActivities", "Activity_ImportRequiresActivation")
                Case "ActivateWarehousePositions"
                    ' The warehouse-position grid maps to the terpWarehousesPlacesItems table and
                    ' its WarehousePlaceItem flag column, so the grid name and the table name
                    ' differ here.
                    ActivateGeneral(Host.Control("TGWarehousePositions"), "terpWarehousesPlacesItems", "WarehousePlaceItem_ImportRequiresActivation")
                Case "ActivateFinancialAccount"
                    ActivateGeneral(Host.Control("TGFinancialAccount"), "terpFinancialAccounts", "FinancialAccount_ImportRequiresActivation")
                Case "ActivateContracts"
                    ActivateContracts(Host.Control("TGContracts"))
            End Select

        End Sub
        '*************************************************************************************************************
        Protected Overrides Sub OnControlEvent(sender As BW2Browser.Forms.Control, e As ControlEventArg)
            MyBase.OnControlEvent(sender, e)

            ' Only Click events are handled, and sender.Name selects the importer; each one is
            ' built with this form as owner and an identifier string, then started with the same
            ' Import(1, 1, 2) call.
            If e.Name = "Click" Then
                Select Case sender.Name
                    Case "ButtonImportAccounts"
                        ' Importers that have an ImportOption receive the option the user chose;
                        ' the ones that are not given it (accounts-and-contacts, personnel
                        ' contacts, project tasks, activities, contracts) are also among the
                        ' buttons EnableImportButtons enables only under CreateAlways.
                        Dim Imp As New ImportAccounts(Me, "ac83260e-4585-4df0-bc37-8c90649a4e27", Nothing)
                        Imp.ImportOption = Properties("Runtime_ImportOption").Value
                        Imp.Import(1, 1, 2)

                    Case "ButtonImportPrivateAccounts"
                        Dim h As New Hashtable
                        ' Private accounts use the same importer and identifier as normal
                        ' accounts; the only difference is this hashtable, which is passed in
                        ' place of Nothing and maps Account_IsIndividualAccount to True.
                        h.Add("Account_IsIndividualAccount", True)
                        Dim Imp As New ImportAccounts(Me, "ac83260e-4585-4df0-bc37-8c90649a4e27", h)
                        Imp.ImportOption = Properties("Runtime_ImportOption").Value
                        Imp.Import(1, 1, 2)

                    Case "ButtonImportAccountsAndContacts"
                        Dim Imp As New ImportAccountAndContacts(Me, "ac83260e-4585-4df0-bc37-8c90649a4e27", Nothing)
                        Imp.Import(1, 1, 2)

                    Case "ButtonImportContacts"
                        Dim Imp As New ImportAccountsContacts(Me, "131c25cc-2c4b-4f8a-8783-551db4613042", Nothing)
                        Imp.ImportOption = Properties("Runtime_ImportOption").Value
                        Imp.Import(1, 1, 2)

                    Case "ButtonImportPersonnelContacts"
                        Dim Imp As New ImportPersonnelContacts(Me, "7316f2e8-b2ae-41df-a657-053080a3f79d", Nothing)
                        Imp.Import(1, 1, 2)

                    Case "ButtonImportPersonnels"
                        ' One initial password is asked for and applies to every personnel row in
                        ' the import; an empty answer skips the import entirely, so nothing is
                        ' created without a password.
                        Dim InitialPassword = InputBox("SpecifyInitialPasswordForAllUsers", "Prime", "msgbox2", "", Nothing, False)
                        If InitialPassword <> "" Then
                            ' The trace entry records only that a password was given, not its
                            ' value.
                            Portal.Trace.Log("IMPORT Personnels - Initial Password specified", Me)
                            Dim Imp = New ImportPersonnels(Me, "704b5049-e657-4d8e-8328-d6d6e0141384", InitialPassword, Nothing)
                            Imp.ImportOption = Properties("Runtime_ImportOption").Value
                            Imp.Import(1, 1, 2)
                        End If

                    Case "ButtonImportProducts"
                        Dim Imp As New ImportProducts(Me, "c52594a8-78a0-48d2-b489-ab7290013dfa", Nothing)
                        Imp.ImportOption = Properties("Runtime_ImportOption").Value
                        Imp.Import(1, 1, 2)

                    Case "ButtonImportProductsVariants"
                        Dim Imp As New ExcelImportProductVariants(Me, "1d825345-757b-4da8-8c50-751924548817", Nothing)
                        Imp.ImportOption = Properties("Runtime_ImportOption").Value
                        Imp.Import(1, 1, 2)

                    Case "ButtonImportWarehousePositions"
                        Dim Imp As New ImportWarehousePositions(Me, "ac8193bb-3f2e-4c0d-b046-376cefe43d85", Nothing)
                        Imp.ImportOption = Properties("Runtime_ImportOption").Value
                        Imp.Import(1, 1, 2)

                    Case "ButtonImportFinancialAccounts"
                        Dim Imp As New ImportFinancialAccount(Me, "87aeda5d-8bc8-4eeb-aa12-5c2e18f9ba2b", Nothing)
                        Imp.ImportOption = Properties("Runtime_ImportOption").Value
                        Imp.Import(1, 1, 2)

                    Case "ButtonImportProjects"
                        Dim Imp As New ImportProjects(Me, "1168418a-e266-4552-8a26-d078a2a70027", Nothing)
                        Imp.ImportOption = Properties("Runtime_ImportOption").Value
                        Imp.Import(1, 1, 2)

                    Case "ButtonImportProjectsTasks"
                        Dim Imp As New ImportProjectsTasks(Me, "35b92f66-a54c-4fc5-adc1-47789c0ad549", Nothing)
                        Imp.Import(1, 1, 2)

                    Case "ButtonImportActivitiesTasks"
                        ' The four activity buttons share the ImportActivities class and differ
                        ' only in the identifier string and the ImportName set here.
                        Dim Imp As New ImportActivities(Me, "d0021790-25e9-4648-9ec2-884273394b9c", Nothing) With {.ImportName = "Import Activities (Tasks)"}
                        Imp.Import(1, 1, 2)

                    Case "ButtonImportActivitiesEmails"
                        Dim Imp As New ImportActivities(Me, "25f94278-a862-405c-81ef-c1c8c59659b6", Nothing) With {.ImportName = "Import Activities (Emails)"}
                        Imp.Import(1, 1, 2)

                    Case "ButtonImportActivitiesPhones"
                        Dim Imp As New ImportActivities(Me, "bb6f9add-944b-4594-9981-5a297a986902", Nothing) With {.ImportName = "Import Activities (Phones)"}
                        Imp.Import(1, 1, 2)

                    Case "ButtonImportActivitiesAppointments"
                        Dim Imp As New ImportActivities(Me, "7dd6f515-f455-4549-8a74-b4e4f8576d69", Nothing) With {.ImportName = "Import Activities (Appointments)"}
                        Imp.Import(1, 1, 2)

                    Case "ButtonImportPostalCodes"
                        Dim Imp As New ImportPostalCodes(Me, "e5137f0b-d64f-48ac-95d1-edd40a9f217f", Nothing)
                        Imp.ImportOption = Properties("Runtime_ImportOption").Value
                        Imp.Import(1, 1, 2)

                    Case "ButtonImportDefaultBaseData"
                        ' Default base data is the only importer built from the form alone, with
                        ' no identifier or extra hashtable.
                        Dim Imp As New ImportDefaultBaseData(Me)
                        Imp.ImportOption = Properties("Runtime_ImportOption").Value
                        Imp.Import(1, 1, 2)

                    Case "ButtonImportContractAndPositions"
                        Dim Imp As New ExcelImportContractAndPositions(Me, "e90fcafb-d9c3-4dd9-b7ba-af73799dece6", Nothing)
                        Imp.Import(1, 1, 2)
                End Select
            End If

        End Sub
        '*************************************************************************************************************
        Protected Overrides Sub OnSyncUIState(reason As BW2Browser.BusinessObjects.BusinessProperty)
            MyBase.OnSyncUIState(reason)

            ' reason can be Nothing, so it is checked before its name is read; changes to any
            ' other property leave the buttons as they are.
            If reason IsNot Nothing AndAlso reason.Name = "Runtime_ImportOption" Then
                Dim ImportOption As ImportBase.ImportOptionEnum = reason.Value
                EnableImportButtons(ImportOption)
            End If
        End Sub
        '*************************************************************************************************************
        Protected Sub EnableImportButtons(ByVal importOption As ImportBase.ImportOptionEnum)
            ' Enable is True only for CreateAlways. For example, choosing CreateAlways enables the
            ' accounts-and-contacts, activity and contract buttons and disables products; any
            ' other option does the reverse.
            Dim Enable = importOption = ImportBase.ImportOptionEnum.CreateAlways

            ' Buttons not listed in this method (accounts, private accounts, contacts, personnels,
            ' projects, postal codes) are never changed here and keep whatever state the layout
            ' gives them.
            EnableButtonControl("ButtonImportAccountsAndContacts", Enable)
            EnableButtonControl("ButtonImportPersonnelContacts", Enable)

            EnableButtonControl("ButtonImportProjectsTasks", Enable)

            EnableButtonControl("ButtonImportActivitiesTasks", Enable)
            EnableButtonControl("ButtonImportActivitiesEmails", Enable)
            EnableButtonControl("ButtonImportActivitiesPhones", Enable)
            EnableButtonControl("ButtonImportActivitiesAppointments", Enable)

            ' Products and variants accept every option except CreateAlways.
            EnableButtonControl("ButtonImportProducts", importOption <> ImportBase.ImportOptionEnum.CreateAlways)
            EnableButtonControl("ButtonImportProductsVariants", importOption <> ImportBase.ImportOptionEnum.CreateAlways)
            ' Warehouse positions, financial accounts and default base data pass the chosen option
            ' to their importer in OnControlEvent, but the button is only usable while that option
            ' is CreateAlways.
            EnableButtonControl("ButtonImportWarehousePositions", Enable)
            EnableButtonControl("ButtonImportFinancialAccounts", Enable)
            EnableButtonControl("ButtonImportDefaultBaseData", Enable)
            EnableButtonControl("ButtonImportContractAndPositions", Enable)
        End Sub
        '*************************************************************************************************************
        Protected Overridable Sub ActivateGeneral(ByVal TG As BW2Browser.Controls.TreeGrid, TableName As String, RequiresActivationPropName As String)
            ' The selected IDs come from the grid; GetUpperBound(0) is -1 for an empty array, so
            ' with no selection the method does nothing, not even showing the hourglass.
            Dim idTabl() As Long = TG.GetSelectedIDs

            If idTabl.GetUpperBound(0) >= 0 Then
                Try
                    Application.Hourglass()
                    ShowProgressBar()
                    ' All UPDATE statements are queued into one script that begins with a
                    ' transaction step, and they are sent together by the single Execute call
                    ' after the loop.
                    Using MyDBScript As BW2Browser.Database.DBScript = Portal.CreateDBScript
                        MyDBScript.AddBeginTransaction()
                        MyDBScript.AddCommitAllTransactionsOnExecute()

                        Dim ItemList As String = ""
                        ' The selected IDs are joined into a comma-separated list, which is turned
                        ' into a statement and then cleared whenever the condition below holds or
                        ' the last ID is reached. For example, IDs 5 and 9 give "5,9" at i = 1,
                        ' and for accounts that produces UPDATE terpAccounts SET
                        ' Account_ImportRequiresActivation=0 WHERE
                        ' Account_ImportRequiresActivation=1 AND <grid ID column> IN (5,9).
                        For i As Integer = 0 To idTabl.GetUpperBound(0)
                            If ItemList <> "" Then
                                ItemList &= ","
                            End If

                            ItemList &= idTabl(i)

                            If (i And 256) > 0 OrElse i = idTabl.GetUpperBound(0) Then

                                Dim Sql As String = "UPDATE " & TableName
                                Sql &= " SET " & RequiresActivationPropName & "=0"
                                ' Only rows still flagged 1 are changed, so selecting rows that
                                ' are already activated, or running the action twice, leaves them
                                ' as they are.
                                Sql &= " WHERE " & RequiresActivationPropName & "=1"
                                ' The key column comes from the grid's IDColumn rather than being
                                ' derived from the table name, so the grid and the table passed in
                                ' must describe the same records.
                                Sql &= " AND " & TG.IDColumn & " IN (" & ItemList & ")"
                                MyDBScript.AddSQL(Sql)

                                ItemList = ""
                            End If
                        Next

                        MyDBScript.Execute()
                    End Using

                    ' The grid is reloaded only after a successful Execute, so the cleared flags
                    ' show up; on failure the catch runs and the grid keeps its old data.
                    DirectCast(TG, BW2Browser.Forms.Control).RefreshData()

                Catch exc As Exception
                    ' The error is logged and shown with the ActionFailed caption, and the finally
                    ' block then removes the progress bar and hourglass whether the update worked
                    ' or not.
                    Portal.Trace.Log(exc, Me)
                    MsgBox(GetCaptionByKey("ActionFailed") & " " & exc.Message,
                           "Prime", CType(1, BW2Browser.Forms.MessageBoxStyle), CType(0, BW2Browser.Forms.MessageBoxButtonStyle), Nothing, "")
                Finally
                    HideProgressBar()
                    Application.EndHourglass()
                End Try
            End If
        End Sub
        '*************************************************************************************************************
        Protected Overridable Sub ActivateContracts(ByVal TG As BW2Browser.Controls.TreeGrid)
            ' ActivateContracts follows the same steps as ActivateGeneral, but the table and
            ' column names are fixed and each batch of IDs produces two statements.
            Dim idTabl() As Long = TG.GetSelectedIDs

            If idTabl.GetUpperBound(0) >= 0 Then
                Try
                    Application.Hourglass()
                    ShowProgressBar()
                    Using MyDBScript As BW2Browser.Database.DBScript = Portal.CreateDBScript
                        MyDBScript.AddBeginTransaction()
                        MyDBScript.AddCommitAllTransactionsOnExecute()

                        Dim ItemList As String = ""
                        For i As Integer = 0 To idTabl.GetUpperBound(0)
                            If ItemList <> "" Then
                                ItemList &= ","
                            End If

                            ItemList &= idTabl(i)

                            If (i And 256) > 0 OrElse i = idTabl.GetUpperBound(0) Then
                                ' Sales document headers are matched on their own ID, which is the
                                ' value the contracts grid returns as selected IDs.
                                Dim Sql As String = "UPDATE terpSalesDocuments SET SalesDocument_ImportRequiresActivation=0"
                                Sql &= " WHERE SalesDocument_ImportRequiresActivation=1 AND SalesDocument_ID IN (" & ItemList & ")"
                                MyDBScript.AddSQL(Sql)

                                ' Items are matched on their parent document ID, so clearing a
                                ' contract also clears every flagged item that belongs to it,
                                ' using the same ID list as the header statement.
                                Sql = "UPDATE terpSalesDocumentsItems SET SalesDocumentItem_ImportRequiresActivation=0"
                                Sql &= " WHERE SalesDocumentItem_ImportRequiresActivation=1 AND SalesDocumentItem_SalesDocument_ID IN (" & ItemList & ")"
                                MyDBScript.AddSQL(Sql)

                                ItemList = ""
                            End If
                        Next

                        MyDBScript.Execute()
                    End Using

                    ' Only the contracts grid is refreshed; items cleared by the second statement
                    ' appear only where the grid shows them.
                    DirectCast(TG, BW2Browser.Forms.Control).RefreshData()

                Catch exc As Exception
                    Portal.Trace.Log(exc, Me)
                    MsgBox(GetCaptionByKey("ActionFailed") & " " & exc.Message,
                           "Prime", CType(1, BW2Browser.Forms.MessageBoxStyle), CType(0, BW2Browser.Forms.MessageBoxButtonStyle), Nothing, "")
                Finally
                    HideProgressBar()
                    Application.EndHourglass()
                End Try
            End If
        End Sub
        '*************************************************************************************************************
        Protected Overridable Sub EnableButtonControl(ByVal ButtonName As String, ByVal Enable As Boolean)
            Try
                ' A missing control or any error while setting Enabled is swallowed, so
                ' EnableImportButtons can list buttons that a given layout does not contain
                ' without failing.
                Host.Control(ButtonName).Enabled = Enable
            Catch
            End Try
        End Sub
        '*************************************************************************************************************
    End Class
End Namespace
