' Adds actions to the financial documents overview and dispatches their clicks. Most actions
' create or open items of fixed business object types. The electronic VAT declaration runs as a
' chain: the user browses for a VAT statement, an IVatDeclarationGenerator builds its XML, and the
' XML is saved as a declaration item. The XML can then also be written to a file the user picks,
' and that file's folder is remembered in user settings for the next export.
Imports System.IO
Imports OblaTec.BW2Browser
Imports OblaTec.BW2Browser.BusinessObjects
Imports Nortavex.Business.Constants
Imports Nortavex.Business.Finance.VatDeclaration
Imports Nortavex.ContainerFactory

Namespace Financials
    Public Class OverviewFinancialDocuments
        Inherits BusinessSuiteBase

        ''' <summary>
        ''' Menus are registered here by key, caption key and icon. OnLayout later looks them up by
        ''' the same keys, so it depends on this running first.
        ''' </summary>
        Protected Overrides Sub OnCreate()
            MyBase.OnCreate()

            Menus.Add("Transfer", "Transfer", "filetransfer", "")
            Menus.Add("GeneralLedgerValidationWizard", "GeneralLedgerValidationWizard", "FinPayablesCheck", "")
            Menus.Add("TransferHistory", "TransferHistory", "edit_history", "")
            ' The two VAT entries carry ribbon properties that place them in a shared "vat" group
            ' titled VAT.
            Menus.Add("VATAccounting", "VATAccounting", "money5", "").CustomData("RibbonProperties") = "group=vat;groupText=VAT"
            Menus.Add("ElectronicVatDeclaration", "ElectronicVatDeclaration", "FinGeleralledgerEVAT", "").CustomData("RibbonProperties") = "group=vat;groupText=VAT"
            Menus.Add("WinSalaryImport", "MenuItemWinSalaryImport", "FinGeneralledgerSalaryImport", "")
        End Sub

        Protected Overrides Sub OnLayout()
            MyBase.OnLayout()

            Try
                ' All actions go into one new cell on the search grid's toolbar. Any exception
                ' here, for example when the grid control is not found, is caught so that layout
                ' still completes.
                Dim tb As Controls.ToolBar = CType(Host.Control("TreeGridSearchResult"), Controls.TreeGrid).ToolBar
                Dim cell As Integer = tb.AddCell(False)

                tb.Add(Menus("Transfer"), True, cell)
                tb.Add(Menus("TransferHistory"), True, cell)
                tb.Add(Menus("VATAccounting"), True, cell)
                tb.Add(Menus("WinSalaryImport"), True, cell)
                tb.Add(Menus("ElectronicVatDeclaration"), True, cell)
                tb.Add(Menus("GeneralLedgerValidationWizard"), True, cell)
            Catch ex As System.Exception
            End Try
        End Sub

        Protected Overrides Sub OnMenuItemClick(ByVal Key As String, ByVal button As MouseButtons)
            ' The base handler runs before this class's own dispatch on the key.
            MyBase.OnMenuItemClick(Key, button)

            Select Case Key
                Case "Transfer"
                    CreateItem("6ba4a784-bee1-41d2-a06a-895ceb030bf0", True).Show()
                Case "TransferHistory"
                    Dim financialTransferId As Long = Browse("6b939713-9e1e-46ba-b33e-8786977b06ba", 0, "", "", Nothing)
                    ' Browse returns 0 when nothing is selected, and then no item is opened.
                    If financialTransferId = 0 Then
                        Return
                    End If
                    OpenItem(financialTransferId, Nothing, Nothing).Show()
                Case "VATAccounting"
                    CreateItem("347a72ce-6a0f-4464-9b6b-a1162005e144", False).Show()
                Case "WinSalaryImport"
                    CreateItem("fab5c3ea-1bdd-46f9-a6f7-f9e573fa196d", False).Show()
                Case "ElectronicVatDeclaration" 'VATStatement send
                    CreateElectronicVatDeclaration()
                Case "GeneralLedgerValidationWizard"
                    CreateItem(Nortavex.Business.Constants.Finance.Objects.GeneralLedgerValidationWizard.Guid, False).Show()
            End Select
        End Sub

        ''' <exception cref="DirectoryNotFoundException"></exception>
        Private Sub CreateElectronicVatDeclaration()
            Dim vatStatementContext As New BusinessObjects.BrowseContext()
            vatStatementContext.BrowseGuid = Nortavex.Business.Constants.Finance.Objects.VATStatement.Guid
            ' The browse dialog's OK button is relabelled for this action. A SelectedID of 0 after
            ' DoBrowse means the user chose nothing.
            vatStatementContext.OkButtonCaptionKey = "ProcessEVatDeclaration"
            DoBrowse(vatStatementContext)

            Dim selectedId As Long = vatStatementContext.SelectedID
            If selectedId = 0 Then
                Return
            End If

            ' The generator is resolved through GetItem. Its result supplies the XML text and the
            ' ReportingTill date used to name the file.
            Dim vatDeclaration As ElectronicVatDeclaration = GetItem(Of IVatDeclarationGenerator)(Nothing).GenerateXmlData(selectedId)

            Dim vatDeclarationItem As BusinessItem = CreateItem(Nortavex.Business.Constants.Finance.Objects.ElectronicVatDeclaration.Guid, False)
            ' The declaration item stores the selected ID, the XML and the current user, then
            ' saves and closes. The Finally block closes the item if it is still open, for example
            ' when saving throws. That exception still propagates, so no file is written.
            Try
                vatDeclarationItem.Properties("ElectronicVatDeclaration_FinancialTransfer_ID").ManagedValue = selectedId
                vatDeclarationItem.Properties("ElectronicVatDeclaration_File").ManagedValue = vatDeclaration.XmlData
                vatDeclarationItem.Properties("ElectronicVatDeclaration_User_ID").ManagedValue = Portal.User.ID
                vatDeclarationItem.SaveAndClose()
            Finally
                BusinessItem.CloseItemIfOpen(vatDeclarationItem)
            End Try

            ' This step runs only after the item was saved. An empty path means the dialog was
            ' cancelled, so the declaration stays stored but no file is exported.
            Dim savePath As String = GetFileSavePath(UserSettings, vatDeclaration.ReportingTill)
            If Not String.IsNullOrEmpty(savePath) Then
                File.WriteAllText(savePath, vatDeclaration.XmlData)
            End If
        End Sub

        ''' <summary>
        ''' The dialog starts in the last remembered folder if that setting exists. The default file
        ''' name is ReportingTill formatted as yyyyMMdd followed by "_eMWST.xml".
        ''' </summary>
        Private Shared Function GetFileSavePath(ByVal settings As IUserSetting, ByVal reportingTill As Date) As String
            Dim exportPath As String = ""
            If settings.KeyExists("ElectronicVatDeclarationPath") Then
                exportPath = settings.GetString("ElectronicVatDeclarationPath")
            End If

            Dim dialog As New SaveFileDialog()
            dialog.Filter = "xml files (*.xml)|*.xml"
            dialog.DefaultExt = "*.xml"
            dialog.CheckPathExists = True
            dialog.InitialDirectory = exportPath
            dialog.FileName = reportingTill.ToString("yyyyMMdd") & "_eMWST.xml"

            ' An empty string is the caller's signal that the user did not confirm the dialog.
            If dialog.ShowDialog() <> System.Windows.Forms.DialogResult.OK Then Return ""

            ' Remember path in settings
            Dim folder As String = System.IO.Path.GetDirectoryName(dialog.FileName)
            ' The chosen folder is stored and written out only when it is non-empty, so the next
            ' export opens there.
            If Not String.IsNullOrEmpty(folder) Then
                settings.SetValue("ElectronicVatDeclarationPath", folder)
                settings.Write()
            End If

            Return dialog.FileName
        End Function
    End Class
End Namespace
