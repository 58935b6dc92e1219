' Turns a double-click on a report row into a report run. The row's item ID is resolved to a GUID,
' and a Select Case on that GUID picks the parameter wizard to create, the Use* flags to switch on
' and any extra values to copy. Once the wizard returns OK, FillProperties copies the shared
' parameters onto this item's own properties, creating each one on first use. InvokeReport then
' runs the report engine against this item. A few rows instead open another item directly or
' produce a liquidity report outside the engine.
Imports OblaTec.BusinessSuite.Reports
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.BusinessObjects.BusinessItem
Imports OblaTec.BW2Browser.Forms
Imports OblaTec.BW2Browser.Tools
Imports Nortavex.Business.Constants
Imports Nortavex.Business.Constants.Finance.Objects
Imports Nortavex.Business.Constants.Finance.Reports

Namespace Financials.Reports

    Public Class OverviewAnalyses

        Inherits BusinessSuite.BusinessSuiteBase

        ''' <summary>
        ''' Only DoubleClickRow is consumed here, and every other event goes to the base handler. A
        ''' double-click is marked handled even when it comes from a control other than TreeGrid1,
        ''' so such clicks do nothing.
        ''' </summary>
        Protected Overrides Sub OnControlEvent(ByVal Sender As OblaTec.BW2Browser.Forms.Control, ByVal e As OblaTec.BW2Browser.Forms.ControlEventArg)
            If e.Name = "DoubleClickRow" Then
                e.Handled = True

                If Sender.Name = "TreeGrid1" Then
                    ' The selected row's item ID is mapped to its GUID, which is the Select Case
                    ' key. A GUID that matches no case leaves the click without effect.
                    Dim Report As String = Me.Portal.GetItemGUIDbyID(Sender.SelectedItemID)

                    Select Case Report
                        Case "660500f4-30d7-4ecd-a6ee-94cae8230731", "3feab163-52ee-4752-a12d-a5abfa6ea104", "3667f3c1-e82e-48ff-a827-9ad71dbb9ed0"
                            ' Each wizard is created from a fixed GUID, and its Use* flags and
                            ' report GUID are set before Init. FillProperties later reads the same
                            ' flags to decide which values to copy, so a flag set here controls
                            ' both what the wizard collects and what is handed on.
                            Dim Wizard As WizardBase = CType(Me.Portal.CreateItem("020d501e-9b1f-46ed-be17-3574e3d987df", False), WizardBase)
                            Wizard.UseAccountChart = True
                            Wizard.Properties("Runtime_ReportGUID").Value = Report
                            Wizard.Init()


                            ' Values are copied only after OK; cancelling leaves this item's
                            ' properties as a previous run left them.
                            If Wizard.ShowDialog = BW2DialogResult.OK Then
                                FillProperties(Wizard)
                                ' A one-element array carries the chosen account chart ID, for
                                ' example a chart ID of 3 becomes {3}. That makes InvokeReport
                                ' take its branch that passes IDs.
                                Dim AccountIDs(0) As Long
                                AccountIDs(0) = CType(Wizard.Properties("Runtime_AccountChart_ID").Value, Long)

                                InvokeReport(Report, AccountIDs)
                                End If
                        ' Same flow as the case above. Because UseDateFromTo is also set,
                        ' FillProperties copies the company and the date range as well.
                        Case "74b710a9-b090-4c87-93be-395c4ff12d8c", "0699fb98-0cd4-49d1-85c0-622438af4090", "b0152cc6-261f-449a-8ebc-6d3740199cb3", "94db43e7-779e-4428-9e14-b033bdd36f0d", "9bffe5fd-c144-4e23-ba22-64dca40370da"
                            Dim Wizard As WizardBase = CType(Me.Portal.CreateItem("9a031914-b330-4d06-afe8-3d275ed2ec78", False), WizardBase)
                            Wizard.UseAccountChart = True
                            Wizard.UseDateFromTo = True
                            Wizard.Properties("Runtime_ReportGUID").Value = Report
                            Wizard.Init()


                            If Wizard.ShowDialog = BW2DialogResult.OK Then
                                FillProperties(Wizard)
                                Dim AccountIDs(0) As Long
                                AccountIDs(0) = CType(Wizard.Properties("Runtime_AccountChart_ID").Value, Long)

                                InvokeReport(Report, AccountIDs)
                                End If

                        ' UseMultiCompany adds the company list to the copied values, alongside
                        ' the chart and the date range.
                        Case "7d133d44-9f14-4533-afab-479cb889f197", "01eefbf5-5a3b-418e-9e90-f3172c9625e1", "f4057ada-ed06-40d7-a5cd-ca3946ee7107", "d4eec3a5-7ae2-433f-93be-d41886ea629b"
                            Dim Wizard As WizardBase = CType(Me.Portal.CreateItem("84fd9ecb-ea4f-4399-a770-64d0330791b3", False), WizardBase)
                            Wizard.UseAccountChart = True
                            Wizard.UseDateFromTo = True
                            Wizard.UseMultiCompany = True
                            Wizard.Properties("Runtime_ReportGUID").Value = Report
                            Wizard.Init()


                            If Wizard.ShowDialog = BW2DialogResult.OK Then
                                FillProperties(Wizard)
                                Dim AccountIDs(0) As Long
                                AccountIDs(0) = CType(Wizard.Properties("Runtime_AccountChart_ID").Value, Long)

                                InvokeReport(Report, AccountIDs)
                                End If

                        ' UseIDFromTo and UseSeparatePagesFlag add the account code range and the
                        ' separate-pages flag to what FillProperties copies.
                        Case "4244a775-699d-4e5c-9bee-5f8e9adef76c", "257211ef-77df-464a-bd95-b0495b15c318"
                            Dim Wizard As WizardBase = CType(Me.Portal.CreateItem("f4a4831d-7d4d-4fe1-a3a6-adee4243f339", False), WizardBase)
                            Wizard.UseAccountChart = True
                            Wizard.UseDateFromTo = True
                            Wizard.UseIDFromTo = True
                            Wizard.UseSeparatePagesFlag = True
                            Wizard.Properties("Runtime_ReportGUID").Value = Report
                            Wizard.Init()


                            If Wizard.ShowDialog = BW2DialogResult.OK Then
                                FillProperties(Wizard)
                                Dim AccountIDs(0) As Long
                                AccountIDs(0) = CType(Wizard.Properties("Runtime_AccountChart_ID").Value, Long)

                                InvokeReport(Report, AccountIDs)
                                End If

                        ' No account chart is used here, so InvokeReport is called without IDs and
                        ' builds the engine without them.
                        Case "5a02014b-0c6f-440c-989c-547117e6641e", "94093abb-dd3d-4797-9590-1cf61e107300", "04146552-ab47-42c8-9e51-6e072cdc5ddb"
                            Dim Wizard As WizardBase = CType(Me.Portal.CreateItem("879b3838-b1bf-4085-b379-2863e89d491c", False), WizardBase)
                            Wizard.UseDateFromTo = True
                            Wizard.Properties("Runtime_ReportGUID").Value = Report
                            Wizard.Init()

                            If Wizard.ShowDialog = BW2DialogResult.OK Then
                                FillProperties(Wizard)
                                InvokeReport(Report)
                                End If

                        ' Besides the shared values, the VAT accounting ID is copied onto this
                        ' item, with its property created on first use.
                        Case VatDeclarationLegacy.Guid, VatDeclaration.Guid
                            Dim Wizard As WizardBase = CType(Me.Portal.CreateItem("043f964e-46af-4837-93fb-7950ab43349e", False), WizardBase)
                            Wizard.UseDateFromTo = True
                            Wizard.Properties("Runtime_ReportGUID").Value = Report
                            Wizard.Init()

                            If Wizard.ShowDialog = BW2DialogResult.OK Then
                                FillProperties(Wizard)

                                If Not Me.Properties.Exists("Runtime_VATAccounting_ID") Then
                                    Me.Properties.Add("Runtime_VATAccounting_ID", BusinessProperty.BusinessPropertyDataTypeEnum.tInteger, True)
                                End If

                                Me.Properties("Runtime_VATAccounting_ID").Value = CLng(Wizard.Properties("Runtime_VATAccounting_ID").Value)

                                InvokeReport(Report)
                                End If

                        ' These rows open a financial-account item as a dialog with the report
                        ' GUID set on it instead of a wizard. No report is invoked here and the
                        ' dialog result is not checked.
                        Case "6b11fef0-5a14-4de6-9f12-e629c8c1b4e5", "5f915788-c769-45f3-80c8-f154df5603ff", "94b34754-debf-414c-a4b9-0d12dc25c352", "6f3770c4-87a8-4a82-8bb3-6d54fdd22e7c"
                            Dim ItemFinancialAccount As BusinessItem = MyBase.Portal.CreateItem("513260e9-ad6c-4003-921f-a45b8d5f2152", False)
                            ItemFinancialAccount.Properties("Runtime_ReportGUID").Value = Report
                            ItemFinancialAccount.ShowDialog()

                        ' Opens a budget item as a dialog without passing any report GUID.
                        Case "37701c62-a3c9-4d14-b6b0-5644c0662807"
                            Dim ItemFinancialAccountBudget As BusinessItem = MyBase.Portal.CreateItem("e7044848-2e97-4cb2-98f1-abd5a393d2aa", False)
                            ItemFinancialAccountBudget.ShowDialog()

                        Case "ca393b55-12b5-489f-86c0-d6b852b3ddd7"
                            ' The wizard is cast to its concrete type so SortBy can be read. The
                            ' enum is stored on this item as an integer, so ByNumber arrives as 1.
                            Dim Wizard As GeneralLedgerReportWizard = CType(Me.Portal.CreateItem("6dd8c82c-df4d-4992-9ab5-6c32623b42b5", False), GeneralLedgerReportWizard)
                            Wizard.UseDateFromTo = True
                            Wizard.Properties("Runtime_ReportGUID").Value = Report
                            Wizard.Init()

                            If Wizard.ShowDialog = OblaTec.BW2Browser.BusinessObjects.BusinessItem.BW2DialogResult.OK Then
                                FillProperties(Wizard)
                                If Not Me.Properties.Exists("Runtime_Sorting") Then
                                    Me.Properties.Add("Runtime_Sorting", BusinessProperty.BusinessPropertyDataTypeEnum.tInteger, True)
                                End If

                                Me.Properties("Runtime_Sorting").Value = CInt(Wizard.SortBy)

                                InvokeReport(Report)
                                End If

                        Case "2b295384-4751-40ea-99f2-5d6d1b3dd3c7", "efd7cd2c-7c23-490e-b3ff-a21d6361dc48"
                            ' FillProperties runs before the account check, so the shared values
                            ' are copied even when no report follows. AccountId converts the
                            ' wizard's value with CLng, and only a non-zero result sets
                            ' Runtime_Account_ID and shows the report.
                            Dim wizard As AccountBalanceStatementReportWizard = CType(Me.Portal.CreateItem(Nortavex.Business.Constants.Finance.Objects.AccountBalanceStatementWizard.Guid, False), AccountBalanceStatementReportWizard)
                            wizard.UseDateFromTo = True
                            wizard.Properties("Runtime_ReportGUID").Value = Report
                            wizard.Init()

                            If wizard.ShowDialog = OblaTec.BW2Browser.BusinessObjects.BusinessItem.BW2DialogResult.OK Then
                                FillProperties(wizard)
                                If Not Me.Properties.Exists("Runtime_Account_ID") Then
                                    Me.Properties.Add("Runtime_Account_ID", BusinessProperty.BusinessPropertyDataTypeEnum.tInteger, True)
                                End If

                                If wizard.AccountId <> 0 Then
                                    Me.Properties("Runtime_Account_ID").Value = wizard.AccountId
                                    InvokeReport(Report)
                                End If
                            End If

                        Case "1daa9254-fb9d-43dc-b982-dec09f8476ca"
                            Dim Wizard As WizardBase = CType(Me.Portal.CreateItem("ccd26054-406c-4529-9e25-d085eecc7135", False), WizardBase)
                            ' UseDateFromTo is set to False explicitly, so FillProperties skips
                            ' the company and date range. Only the tax code chart ID and the VAT
                            ' accounting ID are added on top of the shared values.
                            Wizard.UseDateFromTo = False
                            Wizard.Properties("Runtime_ReportGUID").Value = Report
                            Wizard.Init()

                            If Wizard.ShowDialog = BW2DialogResult.OK Then
                                FillProperties(Wizard)
                                If Not Me.Properties.Exists("Runtime_TaxcodeChart_ID") Then
                                    Me.Properties.Add("Runtime_TaxcodeChart_ID", BusinessProperty.BusinessPropertyDataTypeEnum.tInteger, True)
                                End If
                                If Not Me.Properties.Exists("Runtime_VATAccounting_ID") Then
                                    Me.Properties.Add("Runtime_VATAccounting_ID", BusinessProperty.BusinessPropertyDataTypeEnum.tInteger, True)
                                End If

                                Me.Properties("Runtime_VATAccounting_ID").Value = CLng(Wizard.Properties("Runtime_VATAccounting_ID").Value)
                                Me.Properties("Runtime_TaxcodeChart_ID").Value = CLng(Wizard.Properties("Runtime_TaxcodeChart_ID").Value)

                                InvokeReport(Report)
                                End If
                        ' This report bypasses both FillProperties and the report engine: the
                        ' wizard produces the planning data, and a separate service builds the
                        ' output from it.
                        Case LiquidityPlaning.Guid
                            Dim wizard As LiquidityPlaningReportWizard = Nothing
                            Dim ret As BW2DialogResult
                            Dim data As Nortavex.Business.Finance.LiquidityPlanningData = Nothing
                            Try
                                ' The data is read from the wizard inside the Try, before the
                                ' Finally closes the wizard. The close also runs when showing the
                                ' dialog throws.
                                wizard = portal.CreateTypedItem(Of LiquidityPlaningReportWizard)(Nortavex.Business.Constants.Finance.Objects.LiquidityPlaningWizard.Guid, False)
                                ret = wizard.ShowDialog()
                                data = wizard.LiquidityPlanningData
                            Finally
                                CloseItemIfOpen(wizard)
                            End Try

                            ' Only an OK result leads to generation. Process.Start hands the
                            ' string returned by GenerateReport to the shell, which opens it with
                            ' its associated application.
                            If ret = BW2DialogResult.OK Then
                                Dim pdf As New LiquidityPlanningReportGenerationService(Me.Portal, data)
                                System.Diagnostics.Process.Start(pdf.GenerateReport())
                            End If
                    End Select
                End If

            Else
                MyBase.OnControlEvent(Sender, e)
            End If

        End Sub

        ''' <summary>
        ''' Copies the wizard's chosen parameters onto this item's properties, which the report
        ''' engine then sees because InvokeReport passes Me. Each target property is created only if
        ''' missing, so repeated runs on the same item reuse it. A value set by an earlier run stays
        ''' in place when a later wizard's flags skip it.
        ''' </summary>
        Private Sub FillProperties(ByVal Wizard As WizardBase)
            ' The first five values are read with no flag check, so every wizard passed in is
            ' expected to carry these properties.
            If Not Me.Properties.Exists("Runtime_AdditionalTitle") Then
                Me.Properties.Add("Runtime_AdditionalTitle", BusinessProperty.BusinessPropertyDataTypeEnum.tString, True)
            End If
            Me.Properties("Runtime_AdditionalTitle").Value = CStr(Wizard.Properties("Runtime_AdditionalTitle").Value)

            If Not Me.Properties.Exists("Runtime_WithProvisionals") Then
                Me.Properties.Add("Runtime_WithProvisionals", BusinessProperty.BusinessPropertyDataTypeEnum.tString, True)
            End If
            ' Stored as text, not a boolean: the text ", 1" when the wizard flag is set, otherwise
            ' an empty string.
            If CBool(Wizard.Properties("Runtime_WithProvisionals").Value) Then
                Me.Properties("Runtime_WithProvisionals").Value = ", 1"
            Else
                Me.Properties("Runtime_WithProvisionals").Value = ""
            End If

            If Not Me.Properties.Exists("Runtime_WithSystemAccounts") Then
                Me.Properties.Add("Runtime_WithSystemAccounts", BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean, True)
            End If
            Me.Properties("Runtime_WithSystemAccounts").Value = CBool(Wizard.Properties("Runtime_WithSystemAccounts").Value)

            If Not Me.Properties.Exists("Runtime_SuppressZero") Then
                Me.Properties.Add("Runtime_SuppressZero", BusinessProperty.BusinessPropertyDataTypeEnum.tString, True)
            End If
            Me.Properties("Runtime_SuppressZero").Value = CBool(Wizard.Properties("Runtime_SuppressZero").Value)

            If Not Me.Properties.Exists("Runtime_Criterions") Then
                Me.Properties.Add("Runtime_Criterions", BusinessProperty.BusinessPropertyDataTypeEnum.tString, True)
            End If
            Me.Properties("Runtime_Criterions").Value = CStr(Wizard.Properties("Runtime_Criterions").Value)

            If Wizard.UseAccountChart Then
                If Not Me.Properties.Exists("Runtime_AccountChart_ID") Then
                    Me.Properties.Add("Runtime_AccountChart_ID", BusinessProperty.BusinessPropertyDataTypeEnum.tInteger, True)
                End If
                Me.Properties("Runtime_AccountChart_ID").Value = CLng(Wizard.Properties("Runtime_AccountChart_ID").Value)
            End If

            ' The company ID is copied under the date flag rather than a flag of its own. A wizard
            ' without UseDateFromTo therefore leaves any earlier company and dates on this item
            ' untouched.
            If Wizard.UseDateFromTo Then
                If Not Me.Properties.Exists("Runtime_Company_ID") Then
                    Me.Properties.Add("Runtime_Company_ID", BusinessProperty.BusinessPropertyDataTypeEnum.tInteger, True)
                End If
                If Not Me.Properties.Exists("Runtime_DateFrom") Then
                    Me.Properties.Add("Runtime_DateFrom", BusinessProperty.BusinessPropertyDataTypeEnum.tDate, True)
                End If
                If Not Me.Properties.Exists("Runtime_DateUntil") Then
                    Me.Properties.Add("Runtime_DateUntil", BusinessProperty.BusinessPropertyDataTypeEnum.tDate, True)
                End If
                Me.Properties("Runtime_Company_ID").Value = CLng(Wizard.Properties("Runtime_Company_ID").Value)
                Me.Properties("Runtime_DateFrom").Value = CDate(Wizard.Properties("Runtime_DateFrom").Value)
                Me.Properties("Runtime_DateUntil").Value = CDate(Wizard.Properties("Runtime_DateUntil").Value)
            End If

            If Wizard.UseIDFromTo Then
                If Not Me.Properties.Exists("Runtime_AccountCodeFrom") Then
                    Me.Properties.Add("Runtime_AccountCodeFrom", BusinessProperty.BusinessPropertyDataTypeEnum.tString, True)
                End If
                If Not Me.Properties.Exists("Runtime_AccountCodeUntil") Then
                    Me.Properties.Add("Runtime_AccountCodeUntil", BusinessProperty.BusinessPropertyDataTypeEnum.tString, True)
                End If

                ' The account range is handed on as short text from the cache rather than as IDs,
                ' so the two selected account IDs become their short codes in the From and Until
                ' properties.
                Me.Properties("Runtime_AccountCodeFrom").Value = Portal.Cache.GetItemTextShort(CLng(Wizard.Properties("Runtime_AccountIDFrom").Value))
                Me.Properties("Runtime_AccountCodeUntil").Value = Portal.Cache.GetItemTextShort(CLng(Wizard.Properties("Runtime_AccountIDUntil").Value))
            End If

            If Wizard.UseMultiCompany Then
                If Not Me.Properties.Exists("Runtime_Companies") Then
                    Me.Properties.Add("Runtime_Companies", BusinessProperty.BusinessPropertyDataTypeEnum.tString, True)
                End If

                ' Assigned without any conversion, unlike every other value copied here.
                Me.Properties("Runtime_Companies").Value = Wizard.Properties("Runtime_Companies").Value
            End If

            If Wizard.UseSeparatePagesFlag Then
                If Not Me.Properties.Exists("Runtime_OnSeparatePages") Then
                    Me.Properties.Add("Runtime_OnSeparatePages", BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean, True)
                End If
                Me.Properties("Runtime_OnSeparatePages").Value = CBool(Wizard.Properties("Runtime_OnSeparatePages").Value)
            End If
        End Sub

        ''' <summary>
        ''' Runs the report against this item. When IDs is Nothing or empty, the engine is built
        ''' without IDs; otherwise the same array is passed in two argument positions.
        ''' </summary>
        Private Sub InvokeReport(ByVal ReportGUID As String, Optional ByVal IDs() As Long = Nothing)
            Try
                ' The hourglass is ended in Finally, so it is cleared even when building or
                ' showing the report throws.
                Application.Hourglass()
                If IDs Is Nothing OrElse IDs.Length <= 0 Then
                    Using Engine As New ReportEngine(Me, ReportGUID, False, False)

                        Engine.ShowReport()

                    End Using
                Else
                    ' Using disposes each engine once ShowReport returns or throws.
                    Using Engine As New ReportEngine(Me, ReportGUID, IDs, False, IDs)

                        Engine.ShowReport()

                    End Using
                End If
            Finally
                Application.EndHourglass()
            End Try


        End Sub

    End Class

End Namespace
